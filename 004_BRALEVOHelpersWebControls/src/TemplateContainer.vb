' A naming container that holds instantiated templates, keeping their child IDs distinct.
Imports System.Web.UI

Public Class TemplateContainer
    Inherits Control
    Implements INamingContainer

End Class
