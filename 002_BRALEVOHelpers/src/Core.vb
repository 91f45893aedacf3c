Imports System.Configuration
Imports System.IO

Imports System.Text.RegularExpressions
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.ComponentModel

''' <summary>
''' Holds two pieces of module-level state: _contentTypes, filled once by the module constructor,
''' and _htmlWords, built on the first read of HtmlWords. Every other member works only on its
''' arguments.
''' </summary>
Public Module Core
    ''' <summary>
    ''' The appSettings indexer yields Nothing when the key is absent, so callers that need a
    ''' fallback can pass the result through OrDefault.
    ''' </summary>
    Public Function GetAppSetting(ByVal settingName As String) As String
        Return ConfigurationManager.AppSettings(settingName)
    End Function

    ''' <summary>
    ''' Returns the whole settings entry (name, connection string, provider) or Nothing when no
    ''' entry has that name.
    ''' </summary>
    Public Function GetConnectionString(ByVal settingName As String) As System.Configuration.ConnectionStringSettings
        Return ConfigurationManager.ConnectionStrings(settingName)
    End Function

    ''' <summary>
    ''' Decides whether inputValue counts as a usable value. Each enabled check can reject it, and
    ''' the first one that does returns False, so the order of the checks matters. ValueOrDefault,
    ''' OrDefault, EllipseString and SaveToFile all rely on it, so changing a default here changes
    ''' all of them.
    ''' </summary>
    Public Function IsValidValue(ByVal inputValue As Object, Optional ByVal DataTypeComparer As Object = Nothing, Optional ByVal DefaultOnEmptyString As Boolean = True, Optional ByVal DefaultOnDBNull As Boolean = True, Optional ByVal DefaultOnNothing As Boolean = True, Optional ByVal DefaultOnException As Boolean = True, Optional ByVal DefaultOnInvalidDataType As Boolean = False, Optional ByVal DefaultOnZeroByteArray As Boolean = True, Optional ByVal DefaultOnEmptyGuid As Boolean = True, Optional ByVal DefaultOnValues As Object() = Nothing, Optional ByVal DefaultExceptValues As Object() = Nothing) As Boolean
        If DefaultOnInvalidDataType Then
            ' The trial conversion runs only when the runtime types differ. For example, "12"
            ' checked against an Integer comparer converts and passes, while "abc" throws and the
            ' value is rejected.
            If inputValue IsNot Nothing AndAlso DataTypeComparer IsNot Nothing AndAlso inputValue.GetType IsNot DataTypeComparer.GetType Then
                Try
                    Dim x = CTypeDynamic(inputValue, DataTypeComparer.GetType)
                Catch ex As Exception
                    Return False
                End Try
            End If
        End If

        ' A boxed Guid? arrives as either a plain Guid or Nothing, so the DirectCast to Guid
        ' covers both type tests. Guid.Empty is treated as no value.
        If DefaultOnEmptyGuid AndAlso (TypeOf inputValue Is Guid Or TypeOf inputValue Is Guid?) Then
            If DirectCast(inputValue, Guid) = Guid.Empty Then Return False
        End If

        ' Contains compares with Object.Equals, so boxed values match by value and type. An
        ' Integer 0 in the list rejects an input of Integer 0, but not a Long 0.
        If DefaultOnValues IsNot Nothing AndAlso DefaultOnValues.Contains(inputValue) Then
            Return False
        End If

        If DefaultOnNothing And inputValue Is Nothing Then
            Return False
        End If

        If DefaultOnDBNull And inputValue Is DBNull.Value Then
            Return False
        End If

        ' And and AndAlso share one precedence level and group left to right, so the cast to
        ' Byte() is reached only after the TypeOf test has passed.
        If DefaultOnZeroByteArray And TypeOf inputValue Is Byte() AndAlso DirectCast(inputValue, Byte()).Length = 0 Then
            Return False
        End If

        ' The check goes through ToString, so any object whose text is empty is rejected too, not
        ' only String.Empty. An empty StringBuilder is one example.
        If DefaultOnEmptyString And inputValue.ToString = "" Then
            Return False
        End If

        ' Exception objects are rejected, so a result that carries a caught exception is treated
        ' like a missing value.
        If DefaultOnException And TypeOf inputValue Is Exception Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' defaultValue does two jobs: it is the fallback, and it is the type comparer handed to
    ''' IsValidValue. For example, ValueOrDefault(DBNull.Value, 0) gives 0, and ValueOrDefault("5",
    ''' 0, DefaultOnInvalidDataType:=True) gives the Integer 5.
    ''' </summary>
    Public Function ValueOrDefault(ByVal inputValue As Object, ByVal defaultValue As Object, Optional ByVal DefaultOnEmptyString As Boolean = True, Optional ByVal DefaultOnDBNull As Boolean = True, Optional ByVal DefaultOnNothing As Boolean = True, Optional ByVal DefaultOnException As Boolean = True, Optional ByVal DefaultOnInvalidDataType As Boolean = False, Optional ByVal DefaultOnZeroByteArray As Boolean = True, Optional ByVal DefaultOnEmptyGuid As Boolean = True, Optional ByVal DefaultOnValues As Object() = Nothing, Optional ByVal DefaultExceptValues As Object() = Nothing) As Object
        If IsValidValue(inputValue, defaultValue, DefaultOnEmptyString, DefaultOnDBNull, DefaultOnNothing, DefaultOnException, DefaultOnInvalidDataType, DefaultOnZeroByteArray, DefaultOnEmptyGuid, DefaultOnValues, DefaultExceptValues) Then
            If DefaultOnInvalidDataType Then
                ' The value has already passed the trial conversion in IsValidValue, so this
                ' repeats that conversion to return the value in the default's type.
                Return CTypeDynamic(inputValue, defaultValue.GetType)
            Else
                Return inputValue
            End If
        Else
            Return defaultValue
        End If
    End Function

    <Obsolete("Please use ToDefaultIf")>
    Public Function DefaultIf(ByVal inp As Object, ByVal compareValues() As Object, ByVal returnValue As Object) As Object
        ' Forwards to the array overload of ToDefaultIf.
        Return ToDefaultIf(inp, compareValues, returnValue)
    End Function

    ''' <summary>
    ''' Returns returnValue when inp equals any element of compareValues, using Equals. For example,
    ''' ToDefaultIf(-1, {-1, 0}, Nothing) gives Nothing, and 5 passes through unchanged.
    ''' </summary>
    Public Function ToDefaultIf(ByVal inp As Object, ByVal compareValues() As Object, ByVal returnValue As Object) As Object
        If compareValues.Contains(inp) Then
            Return returnValue
        Else
            Return inp
        End If
    End Function

    <Obsolete("Please use ToDefaultIf")>
    Public Function DefaultIf(ByVal inp As Object, ByVal compareValues As Object, ByVal returnValue As Object) As Object
        ' compareValues is typed Object here, so this call binds to the single-value ToDefaultIf,
        ' which compares with Equals against the whole argument.
        Return ToDefaultIf(inp, compareValues, returnValue)
    End Function

    Public Function ToDefaultIf(ByVal inp As Object, ByVal compareValue As Object, ByVal returnValue As Object) As Object
        ' Equals is called on inp, so inp must not be Nothing. Equality follows the runtime type,
        ' so a boxed Integer 1 does not equal a Long 1.
        If inp.Equals(compareValue) Then
            Return returnValue
        Else
            Return inp
        End If
    End Function

    <Obsolete("Please use ToNothingIf")>
    Public Function NothingIf(ByVal inp As Object, ByVal compareValue As Object) As Object
        ' Forwards to ToNothingIf.
        Return ToNothingIf(inp, compareValue)
    End Function

    Public Function ToNothingIf(ByVal inp As Object, ByVal compareValue As Object) As Object
        ' Same comparison rules as the single-value ToDefaultIf, with Nothing as the replacement.
        ' For example, ToNothingIf(0, 0) gives Nothing.
        If inp.Equals(compareValue) Then
            Return Nothing
        Else
            Return inp
        End If
    End Function

    ''' <summary>
    ''' Converts a passed object to String. If the object is NULL, the function returns empty string. 
    ''' Otherwise, the function executes .ToString on the object.
    ''' </summary>
    Public Function ToStringOrEmpty(ByVal inp As Object) As Object
        ' The declared return type is Object, but the result is always a String.
        If inp Is Nothing Then Return ""
        Return inp.ToString()
    End Function

    ''' <summary>
    ''' Wraps a string with an opening and a closing string.
    ''' Unless multiple decoration is allowed, doubled opening or closing strings are collapsed to single ones.
    ''' </summary>
    ''' <param name="inp">The input string to be decorated</param>
    ''' <param name="open">The opening character (string)</param>
    ''' <param name="close">The closing character (string)</param>
    ''' <returns>The decorated string</returns>
    Public Function Decorate(ByVal inp As String, Optional ByVal open As String = "[", Optional ByVal close As String = "]", Optional ByVal AllowMultipleDecorate As Boolean = False, Optional AllowEmptyDecorate As Boolean = False) As String
        Dim returnValue As String = ""
        ' Empty input gives "" unless AllowEmptyDecorate is set, in which case it gives just the
        ' pair, such as "[]".
        If inp <> "" Or AllowEmptyDecorate Then
            If Not AllowMultipleDecorate Then
                ' Wrapping first and collapsing afterwards keeps input that is already decorated
                ' from being doubled. For example, "[x]" becomes "[[x]]" and then "[x]". The
                ' Replace runs once without overlaps, so "[[x" becomes "[[[x]" and then "[[x]".
                returnValue = open & inp & close
                If open <> close Then
                    returnValue = returnValue.Replace(open & open, open) 'if contains [[ replace with [
                    returnValue = returnValue.Replace(close & close, close) 'if contains ]] replace with ]
                Else
                    ' When open and close are the same string, one Replace handles both ends. For
                    ' example, Decorate("'a'", "'", "'") gives "''a''" and then "'a'".
                    returnValue = returnValue.Replace(close & close, close) 'if contains ]] replace with ]
                End If
            Else
                returnValue = open & inp & close
            End If
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Invokes a public method by name on obj. When obj is Nothing, it first creates an instance of
    ''' the class named by className, written as "TypeName" or "TypeName,AssemblyName". Any return
    ''' value of the invoked method is discarded.
    ''' </summary>
    Public Sub CallMethod(ByVal obj As Object, ByVal className As String, ByVal functionName As String, ByVal arguments() As Object)
        Dim t As Type = Nothing
        Dim tName As String()
        Dim tInstance As Object = obj
        Dim objMethod As System.Reflection.MethodInfo = Nothing

        ' When an instance is supplied, its own type name replaces className, so the className
        ' argument only matters when obj is Nothing.
        If tInstance IsNot Nothing Then className = tInstance.GetType.ToString

        ' Only the first two comma-separated parts are used: the type name and the name given to
        ' Assembly.Load.
        tName = className.Split(","c)
        Try
            If tInstance IsNot Nothing Then
                t = tInstance.GetType
            ElseIf tName.Length = 1 Then
                ' Type.GetType with a name that is not assembly-qualified searches only the
                ' calling assembly and the core library, and returns Nothing when it finds no
                ' match.
                t = Type.GetType(tName(0))
            Else
                t = System.Reflection.Assembly.Load(tName(1)).GetType(tName(0))
            End If

            ' Activator.CreateInstance requires the type to have a public parameterless
            ' constructor.
            If tInstance Is Nothing Then tInstance = Activator.CreateInstance(t)

            Try
                ' GetMethod by name alone throws AmbiguousMatchException when the method is
                ' overloaded. The handler below then looks for an overload whose parameters are
                ' all Strings, one per argument. For example, with Run(String) and Run(Integer)
                ' and one argument, Run(String) is chosen.
                objMethod = t.GetMethod(functionName)
                If arguments IsNot Nothing Then
                    objMethod.Invoke(tInstance, arguments)
                Else
                    objMethod.Invoke(tInstance, Nothing)
                End If
            Catch afx As System.Reflection.AmbiguousMatchException
                Dim types(arguments.Length - 1) As Type
                For i As Integer = 0 To types.Length - 1
                    types(i) = GetType(String)
                Next
                objMethod = t.GetMethod(functionName, types)
                objMethod.Invoke(tInstance, arguments)
            End Try

        Finally
            ' These locals are cleared whether the invocation succeeds or fails.
            t = Nothing
            tInstance = Nothing
            objMethod = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Instance or NonPublic finds only non-public instance fields, so public fields and shared
    ''' fields return Nothing. A missing field and a field that holds Nothing give the same result.
    ''' </summary>
    Public Function GetFieldValue(ByVal ctrl As Object, FieldName As String) As Object
        If ctrl Is Nothing Then Return Nothing
        Dim field As System.Reflection.FieldInfo
        ' GetType returns the runtime type, so a private field declared in a base class is not
        ' found this way.
        field = ctrl.GetType.GetField(FieldName, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        If field IsNot Nothing Then
            Return field.GetValue(ctrl)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns value for the property read from a control
    ''' </summary>
    Public Function GetProperty(ByVal ctrl As Object, PropertyName As String, Optional ByVal params() As Object = Nothing) As Object
        If ctrl Is Nothing Then Return Nothing
        Dim pinfo As System.Reflection.PropertyInfo
        ' GetProperty(name) finds public properties and throws AmbiguousMatchException when more
        ' than one property has that name. For indexed properties, params supplies the index
        ' arguments.
        pinfo = ctrl.GetType.GetProperty(PropertyName)
        If pinfo IsNot Nothing Then
            Return pinfo.GetValue(ctrl, params)
        Else
            Return Nothing
        End If
    End Function

    Public Function SetProperty(ByVal ctrl As Object, PropertyName As String, Value As Object, Optional ByVal params() As Object = Nothing) As Boolean
        If ctrl Is Nothing Then Return False
        Dim pinfo As System.Reflection.PropertyInfo
        pinfo = ctrl.GetType.GetProperty(PropertyName)
        If pinfo IsNot Nothing Then
            ' Value goes through Cast first, so String, Integer and Boolean properties get VB
            ' conversions, for example "1" becomes Integer 1. Any other type is passed unchanged,
            ' and SetValue throws if it does not fit.
            pinfo.SetValue(ctrl, Cast(Value, pinfo.PropertyType), Nothing)
            Return True
        Else
            Return False
        End If
    End Function

    Public Function SetFieldValue(ByVal ctrl As Object, FieldName As String, Value As Object, Optional ByVal params() As Object = Nothing) As Boolean
        If ctrl Is Nothing Then Return False
        Dim pinfo As System.Reflection.FieldInfo
        ' Uses the same non-public instance lookup as GetFieldValue, so it can only write fields
        ' that GetFieldValue can read.
        pinfo = ctrl.GetType.GetField(FieldName, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        If pinfo IsNot Nothing Then
            pinfo.SetValue(ctrl, Cast(Value, pinfo.FieldType))
            Return True
        Else
            Return False
        End If
    End Function

    Public Function Parse(Of T)(value As String) As T
        ' Uses the converter registered for T. For example, Parse(Of Integer)("42") gives 42. Text
        ' the converter cannot handle makes it throw.
        Return DirectCast(TypeDescriptor.GetConverter(GetType(T)).ConvertFromString(value), T)
    End Function

    ''' <summary>
    ''' Only String, Integer and Boolean targets are converted; any other type is returned as is.
    ''' CInt rounds halves to the nearest even number, so "2.5" gives 2 and "3.5" gives 4.
    ''' </summary>
    Public Function Cast(obj As Object, AsType As System.Type) As Object
        If AsType Is GetType(String) Then
            Return CStr(obj)
        ElseIf AsType Is GetType(Integer) Then
            Return CInt(obj)
        ElseIf AsType Is GetType(Boolean) Then
            Return CBool(obj)
        Else
            Return obj
        End If
    End Function

    Public Function ToList(ByVal arr As String, Optional ByVal seperator As String = ",", Optional ByVal DecorateOpeningString As String = "", Optional ByVal DecorateClosingString As String = "") As List(Of String)
        Dim returnValue As New List(Of String)
        Dim objVal As String
        ' Every character of seperator splits on its own, and empty entries are kept. For example,
        ' "a, b" split with ", " gives "a", "" and "b".
        Dim vals() As String = arr.Split(seperator.ToCharArray)

        For Each objVal In vals
            returnValue.Add(DecorateOpeningString & objVal.ToString & DecorateClosingString)
        Next

        Return returnValue
    End Function

    Public Function ToCSV(Of T)(arr As IEnumerable(Of T), Seperator As String) As String
        ' With three String arguments after arr, this call resolves to the four-string ToCSV
        ' overload. Like every ToCSV and Concat overload, it ends in the five-argument Concat.
        Return ToCSV(arr, "", "", Seperator)
    End Function

    Public Function ToCSV(Of T)(arr As IEnumerable(Of T), Optional PreProcessor As Func(Of T, String) = Nothing) As String
        Return ToCSV(arr, "", "", ",", PreProcessor)
    End Function

    Public Function ToCSV(Of T)(arr As IEnumerable(Of T), DecorateOpeningString As String, DecorateClosingString As String, Optional PreProcessor As Func(Of T, String) = Nothing) As String
        Return Concat(arr, DecorateOpeningString, DecorateClosingString, ",", PreProcessor)
    End Function

    Public Function ToCSV(Of T)(arr As IEnumerable(Of T), DecorateOpeningString As String, DecorateClosingString As String, Seperator As String, Optional PreProcessor As Func(Of T, String) = Nothing) As String
        Return Concat(arr, DecorateOpeningString, DecorateClosingString, Seperator, PreProcessor)
    End Function

    Public Function Concat(Of T)(arr As IEnumerable(Of T), Seperator As String, Optional PreProcessor As Func(Of T, String) = Nothing) As String
        Return Concat(arr, "", "", Seperator, PreProcessor)
    End Function

    Public Function Concat(Of T)(arr As IEnumerable(Of T), DecorateOpeningString As String, DecorateClosingString As String, Optional PreProcessor As Func(Of T, String) = Nothing) As String
        Return Concat(arr, DecorateOpeningString, DecorateClosingString, ",", PreProcessor)
    End Function

    ''' <summary>
    ''' Joins items through ConcatString, so an item whose decorated text is empty adds nothing, not
    ''' even a separator. For example, {"a", "", "b"} joined with "," gives "a,b". With "[" and "]"
    ''' decoration, the empty item becomes "[]" and is kept.
    ''' </summary>
    Public Function Concat(Of T)(arr As IEnumerable(Of T), DecorateOpeningString As String, DecorateClosingString As String, Seperator As String, Optional PreProcessor As Func(Of T, String) = Nothing) As String
        Dim returnValue As String = ""
        Dim tempString As String = ""

        For Each objVal As T In arr
            tempString = ""

            ' The PreProcessor, when given, replaces ToString as the way each element becomes
            ' text.
            If PreProcessor IsNot Nothing Then
                tempString = PreProcessor(objVal)
            Else
                tempString = objVal.ToString
            End If

            returnValue = ConcatString(returnValue, DecorateOpeningString & tempString & DecorateClosingString, Seperator)
        Next

        Return returnValue
    End Function

    ''' <summary>
    ''' An empty strToAdd returns org unchanged, and an empty org returns strToAdd with no leading
    ''' separator. ForceSingleSeperator trims separator characters from the inner edges, so
    ''' ConcatString("a/", "/b", "/", True) gives "a/b".
    ''' </summary>
    Public Function ConcatString(ByVal org As String, ByVal strToAdd As String, Optional ByVal Seperator As String = ", ", Optional ByVal ForceSingleSeperator As Boolean = False) As String
        If strToAdd <> "" Then
            If org <> "" Then
                If ForceSingleSeperator Then
                    ' The trim treats each character of Seperator on its own, so with ", " any run
                    ' of commas and spaces at the joint is removed.
                    Return org.TrimEnd(Seperator.ToCharArray) & Seperator & strToAdd.TrimStart(Seperator.ToCharArray)
                Else
                    Return org & Seperator & strToAdd
                End If
            Else
                Return strToAdd
            End If
        Else
            Return org
        End If
    End Function

    Public Function ConcatCSV(ByVal org As String, ByVal strToAdd As String, Optional ByVal seperator As String = ", ") As String
        ' Its default separator is ", " with a space, unlike the "," used by Concat and ToCSV.
        Return ConcatString(org, strToAdd, seperator)
    End Function

    ''' <summary>
    ''' Combines two parts of path. Uses \ as the joiner if the first part contains \, otherwise /. 
    ''' Trims the balance \ or / as appropriate.
    ''' </summary>
    Public Function CombinePath(ByVal part1 As String, ByVal part2 As String) As String
        Dim joiner As String = "/"
        If OrDefault(part1, "").ToString.IndexOf("\") >= 0 Then
            joiner = "\"
        End If

        Return ConcatString(OrDefault(part1, "").ToString, OrDefault(part2, "").ToString, joiner, True)
    End Function

    Public Function CombinePath(ByVal part1 As String, ByVal part2 As String, ByVal joiner As String) As String
        ' Both slash kinds are trimmed from the joint whatever joiner is used. Neither part may be
        ' Nothing, because TrimEnd and TrimStart are called on them directly.
        part1 = part1.TrimEnd("\"c, "/"c)
        part2 = part2.TrimStart("\"c, "/"c)
        Return ConcatString(part1, part2, joiner, True)
    End Function

    Public Function ToProperCase(ByVal Input As String) As String
        ' Capitalizes the first letter of each word and lowercases the rest, so "hELLO world"
        ' gives "Hello World".
        Return StrConv(Input, vbProperCase)
    End Function

    ''' <summary>
    ''' Converts a parameter string with key-value pairs (like a5=cm;p1=glu) into Dictionary object.
    ''' </summary>
    Public Function StringToDictionary(ByVal paramString As String, Optional ByVal KeyValueSeperator As String = "=", Optional ByVal EntrySeperator As String = ";") As Dictionary(Of String, String)
        ' The default comparer ignores case, so "A=1;a=2" gives one entry, A with value 1.
        Return StringToDictionary(paramString, StringComparer.OrdinalIgnoreCase, KeyValueSeperator, EntrySeperator)
    End Function

    Public Function StringToDictionary(ByVal paramString As String, ByVal StringComparer As StringComparer, Optional ByVal KeyValueSeperator As String = "=", Optional ByVal EntrySeperator As String = ";") As Dictionary(Of String, String)
        ' Nothing, DBNull and "" all become "". That text has no key-value separator, so the
        ' result is an empty dictionary.
        paramString = ValueOrDefault(paramString, "").ToString
        Dim returnValue As New Dictionary(Of String, String)(StringComparer)

        Dim pairs() As String = Nothing
        Dim tokens() As String = Nothing

        SyncLock returnValue
            ' Each character of EntrySeperator splits entries on its own.
            pairs = paramString.Split(EntrySeperator.ToCharArray)

            For Each pair As String In pairs
                ' A limit of 2 keeps any later separators inside the value, so "q=a=b" gives key q
                ' with value "a=b". Entries with no separator are dropped, and for duplicate keys
                ' the first one wins.
                tokens = pair.Split(KeyValueSeperator.ToCharArray, 2)
                If tokens.Count = 2 Then
                    If Not returnValue.ContainsKey(tokens(0)) Then returnValue.Add(tokens(0), tokens(1))
                End If
            Next
        End SyncLock

        Return returnValue
    End Function

    Public Function DictionaryToString(ByVal dict As List(Of Tuple(Of String, Object)), Optional ByVal KeyValueSeperator As String = "=", Optional EntrySeperator As String = ";") As String
        Dim returnValue As String = ""
        If dict IsNot Nothing AndAlso dict.Count > 0 Then
            For Each d As Tuple(Of String, Object) In dict
                ' ConcatString drops empty parts, so an empty or Nothing value leaves only the key
                ' with no "=". For example, [("a",1),("b",Nothing)] gives "a=1;b".
                returnValue = ConcatCSV(returnValue, ConcatCSV(d.Item1, ValueOrDefault(d.Item2, "").ToString, KeyValueSeperator), EntrySeperator)
            Next
        End If
        Return returnValue
    End Function

    Public Function DictionaryToString(ByVal dict As List(Of KeyValuePair(Of String, Object)), Optional ByVal KeyValueSeperator As String = "=", Optional EntrySeperator As String = ";") As String
        Dim returnValue As String = ""
        If dict IsNot Nothing AndAlso dict.Count > 0 Then
            For Each d As KeyValuePair(Of String, Object) In dict
                ' Uses the same formatting as the tuple overload, including a key with an empty
                ' value coming out as the bare key.
                returnValue = ConcatCSV(returnValue, ConcatCSV(d.Key, ValueOrDefault(d.Value, "").ToString, KeyValueSeperator), EntrySeperator)
            Next
        End If
        Return returnValue
    End Function

    Public Function DictionaryToString(ByVal dict As Dictionary(Of String, String), Optional ByVal KeyValueSeperator As String = "=", Optional EntrySeperator As String = ";") As String
        Dim returnValue As String = ""
        If dict IsNot Nothing AndAlso dict.Count > 0 Then
            For Each d As KeyValuePair(Of String, String) In dict
                ' Uses the same formatting as the other overloads. Entries come out in the
                ' dictionary's enumeration order.
                returnValue = ConcatCSV(returnValue, ConcatCSV(d.Key, ValueOrDefault(d.Value, "").ToString, KeyValueSeperator), EntrySeperator)
            Next
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Returns a string of Hex characters by converting each Byte to its Hex string counterpart
    ''' </summary>
    ''' <param name="arr">Array of Byte</param>
    ''' <param name="delimiter">Delimiters to be inserted between each byte to convert to Hex</param>
    ''' <returns>String of hex characters</returns>
    Public Function ToHexString(ByVal arr() As Byte, Optional ByVal delimiter As String = "") As String
        ' BitConverter writes upper-case pairs joined by dashes, such as "0A-FF" for {10, 255}.
        ' Replacing the dashes gives "0AFF", or "0A:FF" when the delimiter is ":".
        Dim returnValue As String = BitConverter.ToString(arr)

        Return returnValue.Replace("-", delimiter)
    End Function

    Public Function ToNumber(val As Boolean) As Integer
        ' True gives 1 and False gives 0.
        Return CInt(IIf(val, 1, 0))
    End Function

    Public Function ToYesOrNo(ByVal val As Boolean) As String
        Return IIf(val, "Yes", "No").ToString
    End Function

    Public Function ToBoolean(ByVal val As String) As Boolean
        Dim returnValue As Boolean = False
        ' TryParse accepts "True" and "false" in any case, with surrounding spaces. The fallback
        ' also accepts "1". Anything else, including Nothing, gives False.
        If Boolean.TryParse(val, returnValue) = False Then
            If String.Equals(val, "1") = True Or String.Equals(val, "true", StringComparison.OrdinalIgnoreCase) Then
                returnValue = True
            End If
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Removes the delimiter first. Odd-length input returns an empty array instead of throwing.
    ''' For example, "0A:FF" with ":" gives {10, 255}.
    ''' </summary>
    Public Function ToByteArray(ByVal hex As String, Optional ByVal delimiter As String = "") As Byte()
        'remove any delimiters

        If delimiter <> "" Then hex = hex.Replace(delimiter, "")

        'Check the length of the hex string
        If hex.Length Mod 2 <> 0 Then Return New Byte() {}

        'Convert the hex string to Byte Array
        Dim length_ As Integer = hex.Length / 2

        ' The length is even at this point, so halving it is exact.
        Dim returnValue(length_ - 1) As Byte
        For i As Integer = 0 To length_ - 1
            Dim str = hex.Substring(i * 2, 2)
            ' A pair that is not hex, such as "G1", makes Byte.Parse throw FormatException.
            returnValue(i) = Byte.Parse(str, Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.InvariantCulture)
        Next

        Return returnValue
    End Function

    Public Function GetStreamAsByteArray(ByVal stream As System.IO.Stream) As Byte()
        ' The same as StreamToBytes, which reads until the whole stream is in.
        Return StreamToBytes(stream)
    End Function

    ''' <summary>
    ''' Runs File.Exists on a separate thread and waits at most timeout milliseconds. If the check
    ''' has not finished by then, the result is False. A slow network share with a timeout of 2000
    ''' returns False after two seconds.
    ''' </summary>
    Public Function PathExists(path As String, timeout As Integer) As Boolean
        Dim returnValue As Boolean
        Dim path_ As String = path

        Dim Success As Boolean = True
        Dim exists As Boolean = False

        ' The lambda writes into the captured local exists, which is read only when Join reports
        ' that the thread finished.
        Dim t As New Threading.Thread(Sub() exists = File.Exists(path_))
        t.Start()

        returnValue = t.Join(timeout)
        If Not returnValue Then
            Success = False
            t.Abort()
        End If

        Return Success AndAlso exists
    End Function

    ''' <summary>
    ''' Checks if the path represents a Physical Directory
    ''' </summary>
    Public Function IsDirectory(ByVal path As String) As Boolean
        ' Directory.Exists returns False instead of throwing for a bad path or a permission error.
        Return Directory.Exists(path)
    End Function

    ''' <summary>
    ''' Checks if the path represents a Physical File
    ''' </summary>
    Public Function IsFile(ByVal path As String) As Boolean
        ' File.Exists gives False for directories and for paths it cannot check.
        Return File.Exists(path)
    End Function

    Public Function FixQuotes(ByVal value As String) As String
        ' Doubles single quotes so the text can sit inside a SQL string literal: O'Brien becomes
        ' O''Brien.
        value = Replace(value, "'", "''")
        Return value
    End Function

    Public Function FixJSString(ByVal value As String) As String
        ' Encodes for a JavaScript string literal through EncodeJsString.
        Return EncodeJsString(value)
    End Function

    ' EncodeJsString
    '
    ' This function is used to make sure that a JavaScript
    ' string (i.e. message) does not contain illegal characters.
    ' It does this by adding backslashes before all of the
    ' characters that need them. It also appropriately outputs
    ' high ASCII and Unicode characters so that they display
    ' properly regardless of the page's character set.
    Public Function EncodeJsString(ByVal s As String) As String
        Dim sb As New StringBuilder
        Dim c As Char, i As Integer, iAsc As Integer

        ' Iterate through each character in the passed String.
        For i = 0 To s.Length - 1
            c = s.Chars(i)

            ' Replace illegal characters with encoded equivalent.
            ' If the character is not a special case and printable ASCII
            ' then just print it normally. Otherwise we need to format
            ' it with \u and its hexadecimal numerical equivalent.
            Select Case c
                Case Chr(34)
                    sb.Append("\""")
                Case "\"
                    sb.Append("\\")
                Case "'"
                    sb.Append("\'")
                Case Chr(8)
                    sb.Append("\b")
                Case Chr(12)
                    sb.Append("\f")
                Case Chr(10)
                    sb.Append("\n")
                Case Chr(13)
                    sb.Append("\r")
                Case Chr(9)
                    sb.Append("\t")
                Case Else
                    iAsc = AscW(c)
                    If iAsc < &H20 OrElse iAsc > &H7F Then
                        sb.AppendFormat("\u{0:X04}", iAsc)
                    Else
                        sb.Append(c)
                    End If
            End Select
        Next i
        Return sb.ToString
    End Function

#Region "Serialization and Cloning"
    ''' <summary>
    ''' Makes a deep copy by a binary serialization round trip. inp must not be Nothing. A type not
    ''' marked serializable returns Nothing, but a serializable object with a non-serializable
    ''' member still throws during Serialize.
    ''' </summary>
    Public Function Clone(ByVal inp As Object) As Object
        If inp.GetType.IsSerializable = False Then
            Return Nothing
        End If

        Dim returnValue As Object = ByteArrayToObject(ObjectToByteArray(inp))

        Return returnValue
    End Function

    ''' <summary>
    ''' Converts an object to its Byte array representation
    ''' </summary>
    ''' <param name="obj">Any Serializable object</param>
    ''' <returns>Binary Serialized array of Byte</returns>
    Public Function ObjectToByteArray(ByVal obj As Object) As Byte()
        ' Nothing input gives Nothing instead of an empty array.
        If obj Is Nothing Then
            Return Nothing
        End If

        Dim bf As New BinaryFormatter()
        Dim ms As New MemoryStream()

        bf.Serialize(ms, obj)
        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' Converts a Byte array to its Object representation
    ''' </summary>
    ''' <param name="arrBytes">array of Byte</param>
    ''' <returns>Object</returns>
    Public Function ByteArrayToObject(ByVal arrBytes() As Byte) As Object
        Dim memStream As New MemoryStream()
        Dim binForm As New BinaryFormatter()

        memStream.Write(arrBytes, 0, arrBytes.Length)
        ' Write leaves the position at the end of the data, so the stream is rewound before
        ' Deserialize reads from the start.
        memStream.Seek(0, SeekOrigin.Begin)

        Dim obj As Object = binForm.Deserialize(memStream)

        Return obj
    End Function

    Public Function OrDefault(ByVal inputValue As Object, ByVal defaultValue As Object) As Object
        ' With every default flag, Nothing, DBNull, "", an empty byte array, Guid.Empty and
        ' exception objects all map to defaultValue.
        Return ValueOrDefault(inputValue, defaultValue)
    End Function

    Public Function ParseCustomSettings(ByVal SettingsToParse As String, Optional ByVal SettingsSeperator As String = ";", Optional ByVal ValueSeperator As String = ":") As Dictionary(Of String, String)
        Dim returnValue As New Dictionary(Of String, String)

        Try
            Dim settings() As String = Strings.Split(SettingsToParse, SettingsSeperator)
            Dim setting() As String

            returnValue.Clear()
            For Each s In settings
                setting = Strings.Split(s, ValueSeperator)
                If setting.Length = 2 Then
                    ' Duplicates are checked on the untrimmed key but stored trimmed. With "a:1;
                    ' a:2", the second key " a" passes this check, then Add("a") throws, and the
                    ' catch keeps the first value.
                    If Not returnValue.ContainsKey(setting(0)) Then
                        Try
                            returnValue.Add(setting(0).Trim, setting(1).Trim)
                        Catch ex As Exception
                            'Nothing to do.
                        End Try
                    End If
                End If
            Next
        Catch ex As Exception
            ' Any other failure while parsing returns Nothing instead of a partial dictionary.
            Return Nothing
        End Try

        Return returnValue
    End Function

    Public Function ToListOfFirstColumn(ByVal reader As IDataReader) As List(Of Object)
        Dim returnvalue As New List(Of Object)
        ' The Using disposes the caller's reader once the rows are read, so the reader cannot be
        ' used afterwards. DBNull values are added as they are.
        Using reader
            While reader.Read
                returnvalue.Add(reader.Item(0))
            End While
        End Using
        Return returnvalue
    End Function

    Public Function ToDataTable(ByVal reader As IDataReader) As DataTable
        Dim returnValue As New DataTable
        ' DataTable.Load reads the reader to its end, and the Using then disposes it.
        Using reader
            returnValue.Load(reader)
        End Using
        Return returnValue
    End Function

    Public Function ToDataTable(reader As SqlClient.SqlDataReader) As DataTable
        ' The cast selects the IDataReader overload; without it, this overload would call itself.
        Return ToDataTable(CType(reader, IDataReader))
    End Function

#End Region

    ''' <summary>
    ''' Returns the first row of the DataTable or nothing if DataTable is null or Row count is 0
    ''' </summary>
    ''' <param name="dt">Data Table</param>
    <System.Runtime.CompilerServices.Extension>
    Public Function FirstOrNothing(dt As DataTable) As DataRow
        ' A table with no rows gives Nothing as well.
        If dt Is Nothing Then Return Nothing
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If
    End Function

    Public Function MakeJSSafe(ByVal value As String) As String
        ' Only single quotes get a backslash: "it's" becomes "it\'s". Backslashes and control
        ' characters stay as they are, unlike in EncodeJsString.
        value = Replace(value, "'", "\'")
        Return value
    End Function

    ''' <summary>
    ''' Each element goes through the String overload, which doubles single quotes. The list is
    ''' returned as T, so T must be a type the list converts to, such as IEnumerable(Of String).
    ''' </summary>
    Public Function MakeSQLCompliant(Of T)(ByVal value As IEnumerable(Of String)) As T
        Dim returnValue As List(Of String) = value.ToList
        If returnValue.Count = 0 Then Return value

        For i As Integer = 0 To value.Count - 1
            returnValue(i) = MakeSQLCompliant(returnValue(i).ToString)
        Next

        Return returnValue.AsEnumerable
    End Function

    Public Function MakeSQLCompliant(ByVal value As String) As String
        ' Same as FixQuotes.
        value = FixQuotes(value)
        Return value
    End Function

    Public Function MakeSQLCompliantParameterName(ByVal value As String) As String
        ' Removes quotes, spaces, slashes, backslashes and dollar signs, so "Order Id/$" becomes
        ' "OrderId".
        value = value.Replace("'", "")
        value = value.Replace(" ", "")
        value = value.Replace("/", "")
        value = value.Replace("\", "")
        value = value.Replace("$", "")
        Return value
    End Function

    ''' <summary>
    ''' Maps a lower-case extension, with its leading dot, to a MIME type. Filled by the module
    ''' constructor and read by GetContentType.
    ''' </summary>
    Private _contentTypes As Dictionary(Of String, String)
    ''' <summary>
    ''' The module's shared constructor runs before the first use of any module member, so
    ''' _contentTypes is always filled before GetContentType runs.
    ''' </summary>
    Sub New()
        LoadContentTypesDictionary()
    End Sub
    ''' <summary>
    ''' Replaces the dictionary with a fresh one each time it is called. Add throws on a duplicate
    ''' key, so each extension may be listed only once.
    ''' </summary>
    Public Sub LoadContentTypesDictionary()
        _contentTypes = New Dictionary(Of String, String)

        _contentTypes.Add(".bmp", "image/bmp")
        _contentTypes.Add(".gif", "image/gif")
        _contentTypes.Add(".jpeg", "image/jpeg")
        _contentTypes.Add(".jpg", "image/jpeg")
        _contentTypes.Add(".png", "image/png")
        _contentTypes.Add(".tif", "image/tiff")
        _contentTypes.Add(".tiff", "image/tiff")

        _contentTypes.Add(".doc", "application/msword")
        _contentTypes.Add(".docx", "application/vnd.openxmlformats-officedocument.wordprocessingml.document")

        _contentTypes.Add(".pdf", "application/pdf")

        _contentTypes.Add(".ppt", "application/vnd.ms-powerpoint")
        _contentTypes.Add(".pptx", "application/vnd.openxmlformats-officedocument.presentationml.presentation")

        _contentTypes.Add(".xlsx", "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet")
        _contentTypes.Add(".xls", "application/vnd.ms-excel")

        _contentTypes.Add(".csv", "text/csv")
        _contentTypes.Add(".xml", "text/xml")
        _contentTypes.Add(".txt", "text/plain")

        _contentTypes.Add(".accdb", "application/accdb")

        _contentTypes.Add(".zip", "application/zip")
        _contentTypes.Add(".ogg", "application/ogg")
        _contentTypes.Add(".mp3", "audio/mpeg")

        _contentTypes.Add(".wma", "audio/x-ms-wma")
        _contentTypes.Add(".wav", "audio/x-wav")
        _contentTypes.Add(".wmv", "audio/x-ms-wmv")

        _contentTypes.Add(".swf", "application/x-shockwave-flash")
        _contentTypes.Add(".avi", "video/avi")
        _contentTypes.Add(".mp4", "video/mp4")
        _contentTypes.Add(".mpeg", "video/mpeg")
        _contentTypes.Add(".mpg", "video/mpeg")
        _contentTypes.Add(".qt", "video/quicktime")
    End Sub

    Public Function GetContentType(ext As String) As String
        ' The dictionary compares case-sensitively, so the extension is lowercased and given a
        ' leading dot: "PDF" and ".pdf" both become ".pdf".
        ext = ext.ToLower
        If Not ext.StartsWith(".") Then ext = "." & ext
        If _contentTypes.ContainsKey(ext) Then Return _contentTypes(ext)
        ' An unknown extension falls back to "application/" plus the extension without its dot, so
        ' "abc" gives "application/abc".
        Return "application/" + ext.Substring(1)
    End Function

    Public Function ToDataURI(ByVal contentType As String, inp() As Byte) As String
        ' For example, ("image/png", {1, 2, 3}) gives "data:image/png;base64,AQID".
        Dim base64 As String = Convert.ToBase64String(inp)
        Dim returnvalue As String = "data:" & contentType & ";base64," & base64

        Return returnvalue
    End Function

    Public Function StreamToBytes(ByVal input As Stream) As Byte()
        ' The buffer is sized from Length, so the stream must support Length. The loop stops when
        ' the buffer is full or when Read returns 0, whichever comes first.
        Dim returnValue(input.Length - 1) As Byte
        ' A stream may give fewer bytes than asked for on each read.
        Dim count As Integer = 0
        Do While count < returnValue.Length
            Dim read As Integer = input.Read(returnValue, count, returnValue.Length - count)
            If read = 0 Then Exit Do
            count += read
        Loop
        ' The input stream is closed here, so callers must not use it afterwards.
        input.Close()
        Return returnValue
    End Function

    Public Function WriteStreamToFile(input As Stream, filePath As String, Optional Overwrite As Boolean = False) As Boolean
        ' An existing file without Overwrite returns False. Every failure in this method is
        ' reported as False instead of an exception.
        If File.Exists(filePath) And Not Overwrite Then
            Return False
        End If
        If File.Exists(filePath) Then
            Try
                File.Delete(filePath)
            Catch ex As Exception
                Return False
            End Try
        End If

        Try
            Using f = File.OpenWrite(filePath)
                Dim inputArray() As Byte = StreamToBytes(input)
                f.Write(inputArray, 0, inputArray.Length)
            End Using
            Return True
        Catch ex As Exception
            ' Removes a partly written file, so a failed write does not leave a truncated copy
            ' behind.
            If File.Exists(filePath) Then File.Delete(filePath)
            Return False
        End Try
    End Function


    Function Ellipse(input As String, maxChars As Integer, Optional ByVal stripHTMLTags As Boolean = True, Optional ByVal preserveLineBreaks As Boolean = True) As String
        ' Forwards to EllipseString, leaving the later options at their defaults.
        Return EllipseString(input, maxChars, stripHTMLTags, preserveLineBreaks)
    End Function

    ''' <summary>
    ''' The order is fixed: strip tags, collapse line breaks, truncate, then escape. Escaping after
    ''' truncation means maxChars counts unescaped text and no escape sequence is cut in half. For
    ''' example, "Hello world" with 5 gives "Hello ...". A negative maxChars turns truncation off.
    ''' </summary>
    Function EllipseString(ByVal input As String, maxChars As Integer, Optional ByVal stripHTMLTags As Boolean = True, Optional ByVal preserveLineBreaks As Boolean = True, Optional ByVal removeExcessiveLineBreaks As Boolean = True, Optional ByVal makeJSSafe As Boolean = False, Optional ByVal fixQuotes As Boolean = False) As String
        Dim output As String = ""
        Try
            If IsValidValue(input) Then
                If stripHTMLTags Then
                    input = StripHTML(input, preserveLineBreaks)
                End If
                If removeExcessiveLineBreaks Then
                    ' A single non-overlapping pass only halves runs of line breaks, so four
                    ' consecutive CRLFs become two.
                    input = input.Replace(vbCrLf & vbCrLf, vbCrLf)
                End If
                If input.Length > maxChars And maxChars >= 0 Then
                    output = Left(input, maxChars) & " ..."
                Else
                    output = input
                End If
            Else
                output = ""
            End If
            ' The fixQuotes parameter hides the function of the same name, because VB names ignore
            ' case, so the module name is needed to reach the function.
            If fixQuotes Then output = Core.FixQuotes(output)
            If makeJSSafe Then output = FixJSString(output)
        Catch ex As Exception
            ' Any failure during the process gives "".
            output = ""
        End Try
        Return output
    End Function

    Public Function ReplaceHTMLLineBreaks(ByVal htmlContent As String, ByVal replaceWith As String) As String
        ' Matches <br>, <br/> and <br /> in any case, with optional spaces before the slash.
        Return Regex.Replace(htmlContent, "<br\s*/?>", replaceWith, RegexOptions.Multiline Or RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Filled lazily by HtmlWords and never replaced afterwards.
    ''' </summary>
    Private _htmlWords As Dictionary(Of String, String)

    Public ReadOnly Property HtmlWords As Dictionary(Of String, String)
        Get
            If _htmlWords Is Nothing Then
                ' Filled before it is shared, so another thread never reads a half-filled dictionary.
                Dim words As New Dictionary(Of String, String)
                SyncLock words
                    words.Add("&nbsp;", " ")
                    words.Add("&copy;", "copyright")
                    words.Add("&amp;", "&")
                End SyncLock
                _htmlWords = words
            End If
            Return _htmlWords
        End Get
    End Property
    ''' <summary>
    ''' The replacements run one after another, so the output of one can be matched by a later one.
    ''' If &amp;nbsp; is handled before &amp;amp;, then "&amp;amp;nbsp;" ends up as "&amp;nbsp;"
    ''' instead of a space.
    ''' </summary>
    Public Function ReplaceHTMLSpecialWords(ByVal htmlContent As String) As String
        Dim returnValue As String = htmlContent

        For Each d As KeyValuePair(Of String, String) In HtmlWords
            returnValue = returnValue.Replace(d.Key, d.Value)
        Next

        Return returnValue
    End Function

    Function StripHTML(ByVal strHTML As String, Optional ByVal preserveLineBreaks As Boolean = True) As String
        Dim returnValue As String = strHTML
        If preserveLineBreaks Then
            ' Line breaks become CRLF before the tag pattern runs, because that pattern would
            ' otherwise delete the <br> tags.
            returnValue = ReplaceHTMLLineBreaks(strHTML, vbCrLf)
        End If

        ' Each match runs lazily from "<" to the nearest ">", with no other "<" between them, so
        ' "a<b>c</b>" gives "ac". A lone "<" with no ">" after it stays in the text.
        returnValue = Regex.Replace(returnValue, "<[^<]+?>", String.Empty, RegexOptions.Multiline Or RegexOptions.IgnoreCase)

        returnValue = ReplaceHTMLSpecialWords(returnValue)

        Return returnValue
    End Function

    ''' <summary>
    ''' Keeps only the listed tags, with their attributes, and turns plain newlines into &lt;br
    ''' /&gt; tags. Every tag is lowercased first, so the later patterns only need to handle lower
    ''' case.
    ''' </summary>
    Function CleanHtml(ByVal html As String) As String
        'None of the rules below use the singleline option, which is why the rules use [^>] or [^<] instead of ".".

        html = html.Replace("&nbsp;", " ").Trim

        ' Tag handling is skipped when the text contains no "<".
        If html.IndexOf("<") >= 0 Then
            'Convert all tags to lower case
            html = Regex.Replace(html, "<[^>]+>", Function(m As Match) m.ToString().ToLower())

            'remove all tags except for those listed below
            Dim allowedTags As String = "i|b|u|sup|sub|ol|ul|li|br|h2|h3|h4|h5|span|div|p|a|img|blockquote"

            ' The conditional group checks the tag name. For an allowed name, it tries to match
            ' the literal "notag", which fails, so the tag is kept. Any other name matches, and
            ' the whole tag is removed. Because of the \b, "<b>" is kept but "<big>" is removed.
            Dim tagPattern As String = "</?(?(?=(?:" + allowedTags + ")\b)notag|[a-zA-Z0-9]+)(?:\s[a-zA-Z0-9\-]+=?(?:([""']?).*?\1?)?)*\s*/?>"
            html = Regex.Replace(html, tagPattern, "", RegexOptions.Compiled)

            ' Standardize all <br/> tags, including the whitespace around them, to <br />.
            html = Regex.Replace(html, "\s*<br[^>]*>\s*", "<br />", RegexOptions.Compiled)
        End If

        ' Remove carriage returns and convert the remaining newlines into explicit <br /> tags.
        html = html.Replace(vbCr, String.Empty)
        ' Carriage returns have already been removed, so each newline becomes exactly one tag:
        ' "a\r\nb" becomes "a<br />b".
        html = html.Replace(vbLf, "<br />")
        'Need to use regex replacement because the br's have to be at the end of the string, so String.Replace
        ' would have replaced brs at the beginning and internally too
        html = Regex.Replace(html, "(<br />)+$", String.Empty, RegexOptions.Compiled)

        Return html.Trim()
    End Function

    ''' <summary>
    ''' A StringWriter reports UTF-16, so the XML declaration produced here names utf-16 as its
    ''' encoding.
    ''' </summary>
    Public Function Serialize_XML(obj As Object, objType As Type) As String
        Dim objSerializer As XmlSerializer
        Using sw As New StringWriter()
            objSerializer = New XmlSerializer(objType)
            objSerializer.Serialize(sw, obj)

            Return sw.ToString()
        End Using
    End Function

    Public Function Deserialize_XML(xml As String, objType As Type) As Object
        Using sr = New StringReader(xml)
            Using xmlReader = New XmlTextReader(sr)
                ' With no resolver, the reader does not fetch external resources such as DTDs or
                ' entities named in the document.
                xmlReader.XmlResolver = Nothing
                Dim objSerializer = New XmlSerializer(objType)
                Return objSerializer.Deserialize(xmlReader)
            End Using
        End Using
    End Function

    Public Function Serialize_Binary(data As [Object]) As Byte()
        ' A byte array is returned as the same instance, not run through the formatter.
        Dim bytes As Byte() = TryCast(data, Byte())
        If bytes IsNot Nothing Then
            Return bytes
        End If

        Using ms = New MemoryStream()
            Dim formatter = New BinaryFormatter()
            formatter.Serialize(ms, data)
            Return ms.ToArray()
        End Using
    End Function

    Public Function Deserialize_Binary(Of T)(ByVal data As Byte()) As T
        ' The stream is read-only and reads directly from data.
        Using stream = New MemoryStream(data, False)
            Dim formatter = New BinaryFormatter()
            ' The cast to T throws when the stored object is not a T.
            Return CType(formatter.Deserialize(stream), T)
        End Using
    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function ReplaceString(ByVal str As String, ByVal oldValue As String, ByVal newValue As String, ByVal comparison As StringComparison) As String
        Dim sb As New System.Text.StringBuilder()
        Dim previousIndex As Integer = 0
        Dim index As Integer = str.IndexOf(oldValue, comparison)
        While index <> -1
            sb.Append(str.Substring(previousIndex, index - previousIndex))
            sb.Append(newValue)
            ' The search resumes after the matched text, so a replacement that contains oldValue
            ' is not matched again.
            index += oldValue.Length

            previousIndex = index
            index = str.IndexOf(oldValue, index, comparison)
        End While
        sb.Append(str.Substring(previousIndex))
        Return sb.ToString()
    End Function

    Public Function ToISODateString(ByVal inp As Date, Optional ByVal includeTime As Boolean = True) As String
        If includeTime Then
            ' The T is not a format specifier, so it is copied into the output as a literal.
            Return inp.ToString("yyyy-MM-ddTHH:mm:ss.fff")
        Else
            ' Without the time, the format is the compact eight-digit form with no dashes, not the
            ' dashed form used above.
            Return inp.ToString("yyyyMMdd")
        End If
    End Function

    Public Function ToSQLDateString(ByVal inp As Date, Optional ByVal includeTime As Boolean = True) As String
        ' Same format as ToISODateString.
        Return ToISODateString(inp, includeTime)
    End Function

    Public Function PadLeft(ByVal inp As IEnumerable(Of String), totalWidth As Integer, paddingChar As Char) As List(Of String)
        Dim returnValue As New List(Of String)

        For Each s As String In inp
            ' Shorter strings are padded on the left, so "7" with width 3 and "0" gives "007".
            ' Longer strings are returned unchanged.
            returnValue.Add(s.PadLeft(totalWidth, paddingChar))
        Next

        Return returnValue
    End Function

    ''' <summary>
    ''' Returns Nothing when the file does not exist. Otherwise it reads as many bytes as FileInfo
    ''' reported when the method started.
    ''' </summary>
    Public Function ReadFile(path As String) As Byte()
        Dim returnValue() As Byte = Nothing
        If File.Exists(path) Then
            Dim objFileInfo As New FileInfo(path)

            Dim objFileSize As Long = objFileInfo.Length

            Using objFileStream As FileStream = New FileStream(path, FileMode.Open, FileAccess.Read)
                Using objBinaryReader As BinaryReader = New BinaryReader(objFileStream)
                    returnValue = objBinaryReader.ReadBytes(objFileSize)
                End Using
            End Using
        End If

        Return returnValue
    End Function

    Public Function SaveToFile(data() As Byte, path As String, Optional ByVal overwrite As Boolean = False) As Boolean
        ' ValueOrDefault treats both Nothing and an empty array as no value, so either returns
        ' False and no file is written.
        If ValueOrDefault(data, Nothing) Is Nothing Then Return False

        If File.Exists(path) Then
            If overwrite Then
                File.Delete(path)
            Else
                ' Unlike the missing-data case, an existing file without overwrite throws instead
                ' of returning False.
                Throw New Exception("File with the same name exists. Overwrite not specified.")
            End If
        End If

        ' CreateNew fails if a file with this path exists again by the time the stream opens.
        Using f As New FileStream(path, FileMode.CreateNew)
            f.Write(data, 0, data.Length)
        End Using
        Return True
    End Function


    ''' <summary>
    ''' Tries to convert a String representation of Guid to a Guid value. 
    ''' Returns True / False based on successful / unsuccessful conversion.
    ''' If invalid / malformed value of String is passed, returns false without throwing error 
    ''' </summary>
    ''' <param name="s">String representation of a Guid value</param>
    ''' <param name="result">Guid value of the conversion</param>
    ''' <returns>True / False based on whether the conversion was successful / unsuccessful</returns>
    Public Function IsGUID(ByVal s As String, ByRef result As Guid) As Boolean
        ' Nothing throws ArgumentNullException, while malformed text returns False. On failure
        ' TryParse sets result to Guid.Empty.
        If s Is Nothing Then
            Throw New ArgumentNullException("s")
        End If

        Return Guid.TryParse(s, result)
    End Function

    ''' <summary>
    ''' Linear scan. The = comparison follows Option Compare and is case-sensitive under the
    ''' default Binary.
    ''' </summary>
    Public Function ContainsColumn(ByVal reader As System.Data.IDataReader, ByVal columnName As String) As Boolean
        ' Returns at the first matching name. A reader with no fields gives False.
        For i As Integer = 0 To reader.FieldCount - 1
            If reader.GetName(i) = columnName Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' The HTML that the control renders, as a string.
    ''' </summary>
    Public Function RenderControl(ByVal ctrl As System.Web.UI.Control) As String
        ' Renders into a StringWriter and reads the buffer before both writers are disposed.
        Using sw As New StringWriter(), writer As New System.Web.UI.HtmlTextWriter(sw)
            ctrl.RenderControl(writer)
            Return sw.ToString()
        End Using
    End Function

    ''' <summary>
    ''' The first control under root (root included, depth first) whose server ID is id, or Nothing.
    ''' </summary>
    Public Function FindControlRecursiveServerID(ByVal root As System.Web.UI.Control, ByVal id As String) As System.Web.UI.Control
        ' Passes the server-ID test to the shared depth-first search.
        Return FindControlRecursiveBy(root, Function(c) c.ID = id)
    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Function FindControlRecursive(ByVal root As System.Web.UI.Control, ByVal id As String) As System.Web.UI.Control
        ' Extension-method alias for FindControlRecursiveServerID.
        Return FindControlRecursiveServerID(root, id)
    End Function

    ''' <summary>
    ''' The first control under root (root included, depth first) whose ClientID is clientID, or Nothing.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function FindControlRecursiveClientID(ByVal root As System.Web.UI.Control, ByVal clientID As String) As System.Web.UI.Control
        ' Passes a ClientID test to the shared depth-first search.
        Return FindControlRecursiveBy(root, Function(c) c.ClientID = clientID)
    End Function

    ''' <summary>
    ''' Searches in pre-order: the root is tested first, then each child subtree in Controls order,
    ''' and the first match is returned. The recursion goes as deep as the control tree.
    ''' </summary>
    Private Function FindControlRecursiveBy(ByVal root As System.Web.UI.Control, ByVal match As Func(Of System.Web.UI.Control, Boolean)) As System.Web.UI.Control
        If root Is Nothing Then Return Nothing
        If match(root) Then Return root
        For Each child As System.Web.UI.Control In root.Controls
            Dim found = FindControlRecursiveBy(child, match)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function
End Module
