' Converts a word to its singular or plural form by passing it to Singularizer or Pluralizer.
Namespace Pingularizer
Public Module Core

    Public Function ToSingular(inp As String) As String
        Return Singularizer.Singularize(inp)
    End Function

    Public Function ToPlural(inp As String) As String
        Return Pluralizer.Pluralize(inp)
    End Function

End Module
End Namespace
