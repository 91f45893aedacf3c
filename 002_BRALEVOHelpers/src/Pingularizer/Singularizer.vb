Imports Microsoft.VisualBasic

Namespace Pingularizer
''' <summary>
''' Singularizes words 
''' </summary>
Class Singularizer

#Region "Fields"

    ''' <summary>
    ''' These are whole plural words, also used as ending keys in _rules.
    ''' </summary>
    Private Shared _commonWords() As String = {"users", "promotions"}

    Private Shared _customExceptions As New List(Of String)
    Private Shared _rules As New Dictionary(Of String, String)

#End Region

#Region "Constructor"

    Shared Sub New()
        For Each ex As String In _commonWords
            _rules.Add(ex, ex.Substring(0, ex.Length - 1))
        Next
        _rules.Add("sses", "ss")
        _rules.Add("ves", "f")
        _rules.Add("ies", "y")
        _rules.Add("children", "child")
        _rules.Add("feet", "foot")
        _rules.Add("oxen", "ox")
        ' default exceptions
        _customExceptions.Add("series")
        _customExceptions.Add("aircraft")
        _customExceptions.Add("fish")
        _customExceptions.Add("species")
        _customExceptions.Add("cheese")
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' The match is exact and case-sensitive, with no trimming or lowercasing.
    ''' </summary>
    Public Shared Function IsCommon(inp As String) As Boolean
        For Each cw As String In _commonWords
            If inp = cw Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Public method to convert inp into its singular form.
    ''' </summary>
    ''' <param name="inp">String variable to be converted to singular form.</param>
    ''' <returns>Returns the singular form of inp</returns>
    ''' <remarks></remarks>
    Public Shared Function Singularize(inp As String) As String
        ' Same normalization as Pluralizer: trimmed, lowercased, underscores turned into spaces.
        inp = inp.Replace("_", " ").Trim.ToLower

        ' Returned as is because the fallback would drop its last letter and give "use".
        If inp = "user" Then
            Return "user"
        End If
        If _customExceptions.Contains(inp) Then Return inp

        ' The first rule key the word ends with wins.
        For Each key As KeyValuePair(Of String, String) In _rules

            If inp.EndsWith(key.Key) Then
                inp = ProcessRegularRules(inp, key)
                Return inp
            End If

        Next

        ' if finally reached do final processing
        Return ProcessFallbackRule(inp)

    End Function

    ''' <summary>
    ''' Process rule for no-rule match. 
    ''' </summary>
    ''' <param name="inp">String variable containing text to be processed.</param>
    ''' <returns>Returns provided string minus the last character.</returns>
    ''' <remarks></remarks>
    Private Shared Function ProcessFallbackRule(inp As String) As String
        ' Drops the last character, so "cats" becomes "cat". An empty string throws, since the
        ' length would be -1.
        Return inp.Substring(0, inp.Length - 1)
    End Function

    ''' <summary>
    ''' Processes a specific string sequence based from dictionary
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Function ProcessRegularRules(inp As String, key As KeyValuePair(Of String, String)) As String
        ' For example, "cities" with key "ies" gives "cit" plus "y".
        Return inp.Substring(0, inp.Length - key.Key.Length) + key.Value
    End Function

#End Region

End Class

End Namespace
