Imports System.Text

''' <summary>
''' Handles exporting of DataTables into CSV format.
''' </summary>
Public Class Exporter

    ''' <summary>
    ''' This methods handles exporting datatables into CSV format.
    ''' </summary>
    ''' <param name="table"></param>
    ''' <param name="printHeaders"></param>
    ''' <param name="separator"></param>
    ''' Changed to play nicely with excel and numbers that start with a negative
    ''' by adding an apostrophe in front of them so excel doesn't freak out
    ''' />
    ''' <returns></returns>
    ''' 
    Public Shared Function ExportTableToCSV(table As DataTable, printHeaders As Boolean, Optional separator As String = ",") As String
        Dim sb As New StringBuilder()
        sb.Append("sep=" + separator)
        sb.AppendLine()
        Dim rowCount, colCount As Integer
        Dim stringValue As String

        If (printHeaders = True) Then

            For colCount = 0 To table.Columns.Count - 1
                sb.Append(table.Columns(colCount).ColumnName)

                If colCount <> table.Columns.Count - 1 Then
                    sb.Append(separator)
                Else
                    sb.AppendLine()
                End If
            Next
        End If

        For rowCount = 0 To table.Rows.Count - 1
            For colCount = 0 To table.Columns.Count - 1
                stringValue = table.Rows(rowCount)(colCount).ToString().Trim(" "c)
                If Left(stringValue, 1) = "-" Then
                    stringValue = "'" + stringValue
                End If

                stringValue = stringValue.Replace("""", """""")
                stringValue = """" + stringValue + """"
                sb.Append(stringValue)

                If colCount <> table.Columns.Count - 1 Then
                    sb.Append(separator)
                End If
            Next

            If rowCount <> table.Rows.Count - 1 Then
                sb.AppendLine()
            End If
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Reads a CSV file into a new datatable using the default Tab delimiter.
    ''' </summary>
    ''' <param name="filename">Filename/Path.</param>
    ''' <returns>Returns the filled datatable.</returns>
    Public Function CSV2DataTable(ByVal filename As String) As DataTable
        Return CSV2DataTable(filename, vbTab)
    End Function

    ''' <summary>
    ''' Reads a CSV file into a new datatable.
    ''' </summary>
    ''' <param name="filename">Filename/Path.</param>
    ''' <param name="sepChar">Delimiter</param>
    ''' <returns>Returns the filled datatable.</returns>
    Public Function CSV2DataTable(ByVal filename As String, ByVal sepChar As String) As DataTable
        Dim returnValue As New DataTable
        Dim firstRowContainsFieldNames As Boolean = False
        Try
            Using sr As System.IO.StreamReader = New System.IO.StreamReader(filename)

                While sr.Peek() >= 0

                    Dim fields() As String

                    fields = sr.ReadLine().Split({sepChar}, StringSplitOptions.None)

                    If firstRowContainsFieldNames = False Then

                        For Each field As String In fields
                            field = field.Trim()
                            field = field.Replace("""", "") 'replace double quotes
                            returnValue.Columns.Add(field)
                        Next


                        firstRowContainsFieldNames = True

                    Else
                        Dim row As DataRow = returnValue.NewRow()

                        'Fill row values
                        ' A short or blank line fills only the fields it has.
                        For i As Integer = 0 To Math.Min(returnValue.Columns.Count, fields.Length) - 1
                            fields(i) = fields(i).Trim()
                            fields(i) = fields(i).Replace("""", "") 'replace double quotes
                            row(i) = fields(i)
                        Next
                        returnValue.Rows.Add(row)

                    End If

                End While

                Return returnValue

            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Extracts a datatable out of a CSV formatted string using the default Tab delimiter.
    ''' </summary>
    ''' <param name="inputString">The CSV formatted input string</param>
    ''' <returns>The DataTable extracted from the string. </returns>
    Public Function CSVString2DataTable(ByVal inputString As String) As DataTable
        Return CSVString2DataTable(inputString, vbTab)
    End Function


    ''' <summary>
    ''' Extracts a datatable out of a CSV formatted string.
    ''' </summary>
    ''' <param name="inputString">The CSV formatted input string</param>
    ''' <param name="sepChar">Delimiter</param>
    ''' <returns>The DataTable extracted from the string. </returns>
    Public Function CSVString2DataTable(ByVal inputString As String, ByVal sepChar As String) As DataTable
        Dim returnValue As New DataTable
        Dim firstRowContainsFieldNames As Boolean = False
        Dim sr As System.IO.StreamReader = Nothing


        Dim byteString() As Byte = System.Text.Encoding.UTF8.GetBytes(inputString)

        Dim ms As New System.IO.MemoryStream(byteString)


        sr = New System.IO.StreamReader(ms)


        While sr.Peek() >= 0

            Dim fields() As String

            fields = sr.ReadLine().Split({sepChar}, StringSplitOptions.None)

            If firstRowContainsFieldNames = False Then

                For Each field As String In fields
                    field = field.Trim()
                    field = field.Replace("""", "") 'replace double quotes
                    returnValue.Columns.Add(field)
                Next


                firstRowContainsFieldNames = True

            Else
                Dim row As DataRow = returnValue.NewRow()

                'Fill row values
                ' A short or blank line fills only the fields it has.
                For i As Integer = 0 To Math.Min(returnValue.Columns.Count, fields.Length) - 1
                    fields(i) = fields(i).Trim()
                    fields(i) = fields(i).Replace("""", "") 'replace double quotes
                    row(i) = fields(i)
                Next
                returnValue.Rows.Add(row)

            End If

        End While

        Return returnValue
    End Function

    ''' <summary>
    ''' This class exports an existing datatable into a CSV file.
    ''' </summary>
    ''' <param name="table">The datatable to be exported</param>
    ''' <param name="filename">Filename/Path.</param>
    Public Sub DataTable2CSV(ByVal table As DataTable, ByVal filename As String)
        Call DataTable2CSV(table, filename, vbTab)
    End Sub

    ''' <summary>
    ''' This class exports an existing datatable into a CSV file.
    ''' </summary>
    ''' <param name="table">The datatable to be exported</param>
    ''' <param name="filename">Filename/Path.</param>
    ''' <param name="sepChar">Delimiter</param>
    Public Sub DataTable2CSV(ByVal table As DataTable, ByVal filename As String, ByVal sepChar As String)
        Dim writer As System.IO.StreamWriter = Nothing

        Try
            writer = New System.IO.StreamWriter(filename)
            Dim sep As String = ""
            Dim o As New System.Text.StringBuilder
            For Each col As DataColumn In table.Columns
                o.Append(sep).Append(col.ColumnName)
                sep = sepChar
            Next
            writer.WriteLine(o.ToString())
            For Each row As DataRow In table.Rows
                sep = ""
                o = New System.Text.StringBuilder

                For Each col As DataColumn In table.Columns
                    o.Append(sep).Append(row(col.ColumnName))
                    sep = sepChar
                Next

                writer.WriteLine(o.ToString())
            Next
        Finally
            If writer IsNot Nothing Then writer.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Makes a CSV string out of a datatable object. Default delimiter is tab.
    ''' </summary>
    ''' <param name="table">Datatable containing the data to be converted</param>
    ''' <returns>String in CSV format</returns>
    Public Function DataTable2CSVString(ByVal table As DataTable) As String
        Return DataTable2CSVString(table, vbTab, True)
    End Function

    ''' <summary>
    ''' Makes a CSV string out of a datatable object.
    ''' </summary>
    ''' <param name="table">Datatable containing the data to be converted</param>
    ''' <param name="sepChar">The delimiter to be used</param>
    ''' <returns>String in CSV format</returns>
    Public Function DataTable2CSVString(ByVal table As DataTable, ByVal sepChar As String) As String
        Return DataTable2CSVString(table, sepChar, True)
    End Function

    ''' <summary>
    ''' Makes a CSV string out of a datatable object.
    ''' </summary>
    ''' <param name="table">Datatable containing the data to be converted</param>
    ''' <param name="sepChar">The delimiter to be used</param>
    ''' <param name="ExportColumnName">If set True a header row with the column name will also be set</param>
    ''' <returns>String in CSV format</returns>
    Public Function DataTable2CSVString(ByVal table As DataTable, ByVal sepChar As String, ByVal ExportColumnName As Boolean) As String

        Dim CSVString As String = ""

        Try

            Dim sep As String = ""
            Dim o As New System.Text.StringBuilder
            If ExportColumnName Then
                For Each col As DataColumn In table.Columns
                    o.Append(sep).Append(col.ColumnName)
                    sep = sepChar
                Next
                CSVString = CSVString & o.ToString()

                CSVString = CSVString & vbNewLine
            End If

            For Each row As DataRow In table.Rows
                sep = ""
                o = New System.Text.StringBuilder

                For Each col As DataColumn In table.Columns
                    o.Append(sep).Append(row(col.ColumnName))
                    sep = sepChar
                Next

                CSVString = CSVString & o.ToString()

                CSVString = CSVString & vbNewLine

            Next
        Finally
        End Try

        Return CSVString

    End Function


End Class
