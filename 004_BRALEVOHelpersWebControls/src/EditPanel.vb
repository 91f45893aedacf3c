' Shows one of two panels, a read view and an edit view, and lets client-side clicks on chosen
' trigger controls switch between them. While the markup is parsed, content between ReadTemplate
' and EditTemplate tags is routed into the matching panel. The current mode lives in a hidden
' field, so it survives a postback. In PreRender each instance shows the panel for that mode,
' marks its trigger controls with CSS classes and queues its jQuery click bindings in a
' per-request list. The first instance to render then registers the shared helper script and all
' queued bindings at once.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports BRALEVO.Helpers

<ParseChildren(False)> _
<PersistChildren(True)> _
Public Class EditPanel
    Inherits WebControl
    Implements INamingContainer

    ''' <summary>
    ''' In PreRender the two panels get the classes ReadView and EditView, and the client script
    ''' finds them by those classes inside the panel's own element.
    ''' </summary>
    Protected ReadViewContainer As New Panel With {.ID = "ReadView"}
    Protected EditViewContainer As New Panel With {.ID = "EditView"}
    ''' <summary>
    ''' Holds a FormViewMode name; the client click handlers write to it, and CurrentMode reads it
    ''' after a postback.
    ''' </summary>
    Private WithEvents _hfCurrentMode As New HiddenField With {.ID = "CurrentMode"}
    Private WithEvents _hfTag As New HiddenField() With {.ID = "Tag"}

    ''' <summary>
    ''' Round-trips a string through a hidden field, so a value set before rendering comes back on
    ''' postback.
    ''' </summary>
    Protected Property Tag As String
        Get
            Return _hfTag.Value
        End Get
        Set(value As String)
            _hfTag.Value = value
        End Set
    End Property

    ''' <summary>
    ''' Children are added in the constructor so the panels exist before the parser routes markup
    ''' into them; fixed IDs under this naming container keep each panel's child client IDs
    ''' distinct.
    ''' </summary>
    Public Sub New()
        Controls.Add(ReadViewContainer)
        Controls.Add(EditViewContainer)
        Controls.Add(_hfCurrentMode)
        Controls.Add(_hfTag)
    End Sub


    ''' <summary>
    ''' Stored in HttpContext.Items, so every EditPanel in the current request shares the list, and
    ''' each new request starts without it; it is created on first access.
    ''' </summary>
    Public Overloads Shared ReadOnly Property CombinedJavascriptForAllInstances As List(Of String)
        Get
            If HttpContext.Current.Items("EditPanelInstances_CombinedJavascript") Is Nothing Then HttpContext.Current.Items("EditPanelInstances_CombinedJavascript") = New List(Of String)
            Return HttpContext.Current.Items("EditPanelInstances_CombinedJavascript")
        End Get
    End Property


    ''' <summary>
    ''' Per-request store for the helper script; it reads as an empty string until an instance sets
    ''' it.
    ''' </summary>
    Public Overloads Shared Property PageScript As String
        Get
            If HttpContext.Current.Items("CombinedPageJavascript") Is Nothing Then HttpContext.Current.Items("CombinedPageJavascript") = ""
            Return HttpContext.Current.Items("CombinedPageJavascript")
        End Get
        Set(value As String)
            HttpContext.Current.Items("CombinedPageJavascript") = value
        End Set
    End Property

    Public Overloads Shared Property IsScriptRegistered As Boolean
        Get
            If HttpContext.Current.Items("IsScriptRegistered") Is Nothing Then HttpContext.Current.Items("IsScriptRegistered") = False
            Return HttpContext.Current.Items("IsScriptRegistered")
        End Get
        Set(value As Boolean)
            HttpContext.Current.Items("IsScriptRegistered") = value
        End Set
    End Property


    ''' <summary>
    ''' Builds this panel's client wiring: each ID listed in a trigger property is resolved to a
    ''' control, which gets a click binding that toggles this panel's views and writes the new mode
    ''' into the hidden field, plus CSS marker classes. The script is queued here, not registered;
    ''' Render registers it.
    ''' </summary>
    Private Sub AddRequiredJavascript()

        ' Defines ShowReadView and ShowEditView as jQuery plugins that hide one view and show the
        ' other under the element they are called on; the typeof guard makes the script do nothing
        ' when jQuery is absent.
        Dim s As String = <string><![CDATA[
        if (typeof jQuery !== 'undefined') {
            (function ($) {
                if (!$) return;
                $.fn.ShowReadView = function() {
                        var id = $(this).attr("id");

                        //if (id) {
                            $(this).find(".EditView").hide();
                            $(this).find(".ReadView").show();
                        //}
                    }
                $.fn.ShowEditView = function() {
                        var id = $(this).attr("id");

                        //if (id) {
                            $(this).find(".ReadView").hide();
                            $(this).find(".EditView").show();
                        //}
                    }
            })(jQuery);
        }
                 ]]></string>.Value
        PageScript = s

        Dim jQueryStartupScript As String = ""

        If ReadViewTriggerControlID <> "" Then
            ' Takes a comma-separated list: "btnCancel, btnClose" gives "btnCancel" and "btnClose"
            ' after trimming, and empty entries such as those from ",," are dropped.
            For Each triggerID As String In ReadViewTriggerControlID.Split({","}, StringSplitOptions.RemoveEmptyEntries)
                triggerID = triggerID.Trim

                ' The lookups run in order until one finds a control: edit view, then read view,
                ' then the whole page, each by server ID and then by client ID. A match found
                ' earlier shadows a control with the same ID elsewhere.
                Dim tControl As Control = Nothing
                If (tControl Is Nothing) Then tControl = EditViewContainer.FindControlRecursive(triggerID)
                If (tControl Is Nothing) Then tControl = EditViewContainer.FindControlRecursiveClientID(triggerID)
                If (tControl Is Nothing) Then tControl = ReadViewContainer.FindControlRecursive(triggerID)
                If (tControl Is Nothing) Then tControl = ReadViewContainer.FindControlRecursiveClientID(triggerID)
                If (tControl Is Nothing) Then tControl = Page.FindControlRecursive(triggerID)
                If (tControl Is Nothing) Then tControl = Page.FindControlRecursiveClientID(triggerID)

                If tControl IsNot Nothing Then
                    ' Calling off('click') before on('click') removes earlier click handlers from
                    ' the trigger, so registering again does not stack them; the handler shows
                    ' this panel's read view and stores ReadOnly so the next postback keeps it.
                    jQueryStartupScript &= <string><![CDATA[
                            $('#]]></string>.Value & tControl.ClientID & <string><![CDATA[').off('click');
                            $('#]]></string>.Value & tControl.ClientID & <string><![CDATA[').on('click', function () { $('#]]></string>.Value & ClientID & <string><![CDATA[').ShowReadView(); 
                                $('#]]></string>.Value & _hfCurrentMode.ClientID & <string><![CDATA[').val(']]></string>.Value & FormViewMode.ReadOnly.ToString & <string><![CDATA[');
                            });
                      ]]></string>.Value

                    ' Classes are compared as whole space-separated tokens taken before either
                    ' append, so an existing "ReadViewTrigger" or "Trigger" is not added twice,
                    ' while a class such as "MyTrigger" does not count.
                    If TypeOf tControl Is WebControl Then
                        Dim cssClasses() As String = CType(tControl, WebControl).CssClass.Split(" ".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                        If Not cssClasses.Contains("ReadViewTrigger") Then CType(tControl, WebControl).CssClass &= " ReadViewTrigger"
                        If Not cssClasses.Contains("Trigger") Then CType(tControl, WebControl).CssClass &= " Trigger"
                    End If
                End If
            Next
        End If

        If EditViewTriggerControlID <> "" Then
            For Each triggerID As String In EditViewTriggerControlID.Split({","}, StringSplitOptions.RemoveEmptyEntries)
                triggerID = triggerID.Trim

                Dim tControl As Control = Nothing
                ' This is the same search, but the read view is tried before the edit view.
                If (tControl Is Nothing) Then tControl = ReadViewContainer.FindControlRecursive(triggerID)
                If (tControl Is Nothing) Then tControl = ReadViewContainer.FindControlRecursiveClientID(triggerID)
                If (tControl Is Nothing) Then tControl = EditViewContainer.FindControlRecursive(triggerID)
                If (tControl Is Nothing) Then tControl = EditViewContainer.FindControlRecursiveClientID(triggerID)
                If (tControl Is Nothing) Then tControl = Page.FindControlRecursive(triggerID)
                If (tControl Is Nothing) Then tControl = Page.FindControlRecursiveClientID(triggerID)

                If tControl IsNot Nothing Then
                    ' Mirrors the read binding: the handler shows the edit view and stores Edit in
                    ' the mode field.
                    jQueryStartupScript &= <string><![CDATA[
                            $('#]]></string>.Value & tControl.ClientID & <string><![CDATA[').off('click');
                            $('#]]></string>.Value & tControl.ClientID & <string><![CDATA[').on('click', function () { $('#]]></string>.Value & ClientID & <string><![CDATA[').ShowEditView();
                                $('#]]></string>.Value & _hfCurrentMode.ClientID & <string><![CDATA[').val(']]></string>.Value & FormViewMode.Edit.ToString & <string><![CDATA[');
                            });
                      ]]></string>.Value

                    If TypeOf tControl Is WebControl Then
                        Dim cssClasses() As String = CType(tControl, WebControl).CssClass.Split(" ".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                        If Not cssClasses.Contains("EditViewTrigger") Then CType(tControl, WebControl).CssClass &= " EditViewTrigger"
                        If Not cssClasses.Contains("Trigger") Then CType(tControl, WebControl).CssClass &= " Trigger"
                    End If
                End If
            Next
        End If


        ' Save triggers only get the SaveTrigger and Trigger classes; no click script is generated
        ' for them.
        If SaveTriggerControlID <> "" Then
            For Each triggerID As String In SaveTriggerControlID.Split({","}, StringSplitOptions.RemoveEmptyEntries)
                triggerID = triggerID.Trim

                Dim tControl As Control = Nothing
                If (tControl Is Nothing) Then tControl = EditViewContainer.FindControlRecursive(triggerID)
                If (tControl Is Nothing) Then tControl = EditViewContainer.FindControlRecursiveClientID(triggerID)
                If (tControl Is Nothing) Then tControl = ReadViewContainer.FindControlRecursive(triggerID)
                If (tControl Is Nothing) Then tControl = ReadViewContainer.FindControlRecursiveClientID(triggerID)
                If (tControl Is Nothing) Then tControl = Page.FindControlRecursive(triggerID)
                If (tControl Is Nothing) Then tControl = Page.FindControlRecursiveClientID(triggerID)

                If tControl IsNot Nothing Then
                    If TypeOf tControl Is WebControl Then
                        Dim cssClasses() As String = CType(tControl, WebControl).CssClass.Split(" ".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                        If Not cssClasses.Contains("SaveTrigger") Then CType(tControl, WebControl).CssClass &= " SaveTrigger"
                        If Not cssClasses.Contains("Trigger") Then CType(tControl, WebControl).CssClass &= " Trigger"
                    End If
                End If
            Next
        End If

        ' Queued even when empty, so each panel adds one entry, and the first panel to render
        ' joins them all.
        CombinedJavascriptForAllInstances.Add(jQueryStartupScript & vbNewLine)
    End Sub


    Private _rTemplate As ITemplate = Nothing
    Private _eTemplate As ITemplate = Nothing

    Public Property ReadViewTriggerControlID As String
    Public Property EditViewTriggerControlID As String
    Public Property SaveTriggerControlID As String

    ''' <summary>
    ''' When set, Page_Init instantiates this template in a TemplateContainer inside the read view;
    ''' EditTemplate does the same for the edit view.
    ''' </summary>
    <TemplateContainer(GetType(TemplateContainer)), PersistenceMode(PersistenceMode.InnerProperty)> _
    Public Property ReadTemplate() As ITemplate
        Get
            Return _rTemplate
        End Get
        Set(ByVal rTemplate As ITemplate)
            _rTemplate = rTemplate
        End Set
    End Property


    <TemplateContainer(GetType(TemplateContainer)), PersistenceMode(PersistenceMode.InnerProperty)> _
    Public Property EditTemplate() As ITemplate
        Get
            Return _eTemplate
        End Get
        Set(ByVal eTemplate As ITemplate)
            _eTemplate = eTemplate
        End Set
    End Property

    ''' <summary>
    ''' A hidden-field value that is not an exact, case-sensitive FormViewMode name is reset to
    ''' ReadOnly before parsing, so reading does not throw: "" and "edit" both give ReadOnly, while
    ''' "Edit" gives Edit.
    ''' </summary>
    Public Property CurrentMode As FormViewMode
        Get
            If Not [Enum].IsDefined(GetType(FormViewMode), _hfCurrentMode.Value) Then _hfCurrentMode.Value = FormViewMode.ReadOnly.ToString
            Return [Enum].Parse(GetType(FormViewMode), _hfCurrentMode.Value)
        End Get
        Set(value As FormViewMode)
            _hfCurrentMode.Value = value.ToString
        End Set
    End Property


    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        If ReadTemplate IsNot Nothing Then
            Dim container As New TemplateContainer()
            ReadTemplate.InstantiateIn(container)
            ReadViewContainer.Controls.Add(container)
        End If
        If EditTemplate IsNot Nothing Then
            Dim container As New TemplateContainer()
            EditTemplate.InstantiateIn(container)
            EditViewContainer.Controls.Add(container)
        End If
    End Sub

    Protected Overrides Sub CreateChildControls()
        MyBase.CreateChildControls()

    End Sub

    ''' <summary>
    ''' Remembers which view the parser is filling. It stays set until another opening template tag
    ''' appears, and while it is empty, parsed objects go to the base control.
    ''' </summary>
    Private ControlToAddTo As String = ""
    ''' <summary>
    ''' With ParseChildren(False) the template tags reach this method as literal text, not as
    ''' properties. The method detects them in that text and routes each later parsed object into
    ''' the read or edit panel.
    ''' </summary>
    Protected Overrides Sub AddParsedSubObject(obj As Object)
        If TypeOf obj Is LiteralControl Then
            ' Closing tags are removed first, and they do not reset the target, so content after a
            ' closing tag still goes to the last opened view.
            CType(obj, LiteralControl).Text = CType(obj, LiteralControl).Text.ReplaceString("</edittemplate>", "", StringComparison.OrdinalIgnoreCase).ReplaceString("</readtemplate>", "", StringComparison.OrdinalIgnoreCase)
            ' A space-free, lower-case copy is used only for detection, so "< ReadTemplate >" also
            ' matches, and the regex removes the tag from the real text. For example, a literal
            ' "\r\n  <ReadTemplate>\r\n  " switches to ReadView and, being blank afterwards, is
            ' not added.
            Dim s As String = CType(obj, LiteralControl).Text.Replace(" ", "").Replace(vbCrLf, "").Trim().ToLower()
            If s.Contains("<readtemplate>") Then
                ControlToAddTo = "ReadView"
                CType(obj, LiteralControl).Text = System.Text.RegularExpressions.Regex.Replace(CType(obj, LiteralControl).Text, "<\s*readtemplate\s*>", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                If CType(obj, LiteralControl).Text.Trim = "" Then Exit Sub
            End If
            ' This check comes after the read check, so a literal holding both opening tags routes
            ' to the edit view.
            If s.Contains("<edittemplate>") Then
                ControlToAddTo = "EditView"
                CType(obj, LiteralControl).Text = System.Text.RegularExpressions.Regex.Replace(CType(obj, LiteralControl).Text, "<\s*edittemplate\s*>", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                If CType(obj, LiteralControl).Text.Trim = "" Then Exit Sub
            End If
        End If

        Select Case ControlToAddTo
            Case "ReadView"
                ReadViewContainer.Controls.Add(obj)
            Case "EditView"
                EditViewContainer.Controls.Add(obj)
            Case Else
                MyBase.AddParsedSubObject(obj)
        End Select
    End Sub

    ''' <summary>
    ''' PreRender runs for all controls before any Render, so by the time the first EditPanel
    ''' renders, every panel's bindings are queued. That panel registers the helper script and the
    ''' joined bindings and then clears the list. The flag stops later panels from registering again
    ''' in this request.
    ''' </summary>
    Protected Overrides Sub Render(writer As System.Web.UI.HtmlTextWriter)
        If Not IsScriptRegistered Then
            IsScriptRegistered = True

            ' The jQuery helpers are registered on every request: a full postback renders a new page.
            ScriptManager.RegisterStartupScript(Page, GetType(Page), "EditPanelScript", PageScript, True)

            If CombinedJavascriptForAllInstances.Count > 0 Then
                Dim jScripts As String = ""
                For Each js In CombinedJavascriptForAllInstances
                    jScripts &= js & vbNewLine
                Next
                ScriptManager.RegisterStartupScript(Page, GetType(Page), "EditPanelTrigger", jScripts, True)
                CombinedJavascriptForAllInstances.Clear()
            End If
        End If

        MyBase.Render(writer)
    End Sub


    ''' <summary>
    ''' Sets the initial visibility from CurrentMode with inline display styles, showing Insert the
    ''' same way as Edit, and then queues the client script, which must happen before Render
    ''' registers the queue.
    ''' </summary>
    Private Sub Page_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        ' Removing the class and then appending it leaves exactly one "EditPanel" at the end;
        ' only the whole class name is removed, so a class such as "MyEditPanel" stays.
        ' The client script finds the views by the "ReadView" and "EditView" classes.
        CssClass = System.Text.RegularExpressions.Regex.Replace(CssClass, "(?<!\S)EditPanel(?!\S)", "").Trim
        CssClass = (CssClass & " EditPanel").Trim

        ReadViewContainer.CssClass = System.Text.RegularExpressions.Regex.Replace(ReadViewContainer.CssClass, "(?<!\S)ReadView(?!\S)", "").Trim
        ReadViewContainer.CssClass = (ReadViewContainer.CssClass & " ReadView").Trim

        EditViewContainer.CssClass = System.Text.RegularExpressions.Regex.Replace(EditViewContainer.CssClass, "(?<!\S)EditView(?!\S)", "").Trim
        EditViewContainer.CssClass = (EditViewContainer.CssClass & " EditView").Trim

        If CurrentMode = FormViewMode.ReadOnly Then
            ReadViewContainer.Style("display") = ""
            EditViewContainer.Style("display") = "none"
        ElseIf CurrentMode = FormViewMode.Edit Then
            EditViewContainer.Style("display") = ""
            ReadViewContainer.Style("display") = "none"
        ElseIf CurrentMode = FormViewMode.Insert Then
            EditViewContainer.Style("display") = ""
            ReadViewContainer.Style("display") = "none"
        End If

        AddRequiredJavascript()
    End Sub
End Class
