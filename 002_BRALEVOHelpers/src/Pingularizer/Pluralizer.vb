Namespace Pingularizer
''' <summary>
''' Pluralizes words 
''' </summary>
Friend Class Pluralizer
#Region "Declarations"

    ''' <summary>
    ''' List of commonly used words that will just have an "S" added on the end.
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared _commonWords() As String = {"user", "promotion"}
    ''' <summary>
    ''' Keys are word endings. Pluralize applies the first key the dictionary enumerates that the
    ''' word ends with, not the longest one.
    ''' </summary>
    Private Shared _rules As New Dictionary(Of String, String)

#End Region

#Region "Constuctor"

    ''' <summary>
    ''' Initializes paired rules and the table is initialized with stock rules.
    ''' </summary>
    ''' <remarks>Without Rules.Add("ss", "sses") to prevent words ending in ss to become sss</remarks>
    Shared Sub New()
        For Each key As String In _commonWords
            ' Common words are stored as rules that map to themselves plus "s".
            _rules.Add(key, key & "s")
        Next
        ' "class" becomes "classes", not "classs".
        _rules.Add("ss", "sses")
        _rules.Add("f", "ves")
        ' A word ending in "fe" does not end in "f", so the two rules never compete. For example,
        ' "knife" becomes "knives" and "leaf" becomes "leaves".
        _rules.Add("fe", "ves")
        ' A vowel before the y only takes an "s": "day" becomes "days".
        For Each vowelY In {"ay", "ey", "oy", "uy"} : _rules.Add(vowelY, vowelY & "s") : Next
        ' For example, "city" becomes "cities".
        _rules.Add("y", "ies")
        _rules.Add("child", "children")
        _rules.Add("foot", "feet")
        _rules.Add("ox", "oxen")
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Checks if word is commonly used word that will simply have an "s" added to it.
    ''' </summary>
    ''' <param name="inp">String value for checking</param>
    ''' <returns>True whether the inp is found to be in common word array, False otherwise.</returns>
    ''' <remarks>Usage Example: Dim inp = "user": If IsCommon(inp) then Console.WriteLine(inp) End If</remarks>
    Public Shared Function IsCommon(inp As String) As Boolean
        For Each cw As String In _commonWords
            If inp = cw Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Public method to convert inp into its plural form.
    ''' </summary>
    ''' <param name="inp">String variable to be converted to plural form.</param>
    ''' <returns>Returns the plural form of inp.</returns>
    ''' <remarks>Usage Example: Dim inp = "user": Dim s = Pluralize(inp): Console.WriteLine(s i.e. users)</remarks>
    Public Shared Function Pluralize(inp As String) As String
        ' For example, " Big_City" becomes "big city" and then "big cities". A null inp throws
        ' here.
        inp = inp.Replace("_", " ").Trim.ToLower

        ' "zero" is returned unchanged.
        If inp = "zero" Then
            Return "zero"
        End If
        For Each key As String In _rules.Keys
            If inp.EndsWith(key) Then
                inp = ProcessRegularRules(inp, key)
                Return inp
            End If
        Next
        ' With no matching ending, "s" is appended.
        Return ProcessFallBackRule(inp)
    End Function

    ''' <summary>
    ''' Process fallback rule for no-rule match. Simply adds the letter "s" at the end of provided string input.
    ''' </summary>
    ''' <param name="inp">String variable containing text to be pluralized.</param>
    ''' <returns>Returns converted text to its plural form.</returns>
    ''' <remarks></remarks>
    Private Shared Function ProcessFallBackRule(inp As String) As String
        Return inp & "s"
    End Function

    ''' <summary>
    ''' Processes a specific string sequence based from dictionary
    ''' </summary>
    ''' <param name="inp">The string variable containing text to be pluralized.</param>
    ''' <param name="key">The key to find the value of string sequence to be used as replacement.</param>
    ''' <returns>Returns a string value replaced substring consisting of the provided key parameter.</returns>
    ''' <remarks></remarks>
    Private Shared Function ProcessRegularRules(inp As String, key As String) As String
        Dim upd As String = _rules.Item(key)
        ' Keeps everything before the matched ending and adds its replacement. For example,
        ' "knife" with key "fe" gives "kni" plus "ves".
        Return inp.Substring(0, inp.Length - key.Length) + upd
    End Function

#End Region

End Class
End Namespace
