' Stand-in for the host's EarthSoft.EDP.IO loaders (not on these machines). They hand on to
' TextFieldParser (delimited text), DataSet.ReadXml (xml), ExcelDataReader (xls, xlsx),
' System.IO.Compression (zip) and mdbtools' mdb-export (mdb).
Imports Microsoft.VisualBasic.FileIO

Namespace EarthSoft.EDP.IO

    Friend Module Rows
        ''' <summary>Makes a row with NewRow, sets each field the table has that holds a value so the
        ''' table's column checks run as they do in the host (an empty one stays DBNull: setting it would
        ''' wipe a value that a check computed), then adds the row.</summary>
        Friend Sub Add(ByVal table As DataTable, ByVal names As IList(Of String), ByVal values As IList(Of Object))
            Dim row As DataRow = table.NewRow()
            For i = 0 To Math.Min(names.Count, values.Count) - 1
                If table.Columns.Contains(names(i)) AndAlso values(i) IsNot Nothing AndAlso values(i).ToString <> "" Then
                    row(names(i)) = values(i)
                End If
            Next
            table.Rows.Add(row)
        End Sub

        ''' <summary>Loads each of the tables that the source holds, in the tables' order, between
        ''' InitializeLoad and FinalizeLoad. True when a row was loaded.</summary>
        Friend Function Load(ByVal tables As IEnumerable, ByVal source As DataSet) As Boolean
            Dim loaded As Boolean = False
            For Each table As EddTable In tables
                If Not source.Tables.Contains(table.TableName) Then Continue For
                Dim data As DataTable = source.Tables(table.TableName)
                Dim names = ColumnNames(data).ToList()
                table.InitializeLoad()
                For Each r As DataRow In data.Rows
                    Add(table, names, r.ItemArray)
                    loaded = True
                Next
                table.FinalizeLoad()
            Next
            Return loaded
        End Function

        ''' <summary>Reads delimited text into a table of that name whose columns are the names given,
        ''' or, when names is Nothing, those the first line gives.</summary>
        Friend Function ReadText(ByVal parser As TextFieldParser, ByVal tableName As String, ByVal names As IEnumerable(Of String), ByVal delimiter As Char, ByVal quote As String) As DataTable
            Using parser
                parser.SetDelimiters(delimiter)
                parser.HasFieldsEnclosedInQuotes = Not String.IsNullOrEmpty(quote)
                Dim data As New DataTable(tableName)
                If names Is Nothing AndAlso Not parser.EndOfData Then names = parser.ReadFields()
                For Each name In names
                    data.Columns.Add(name)
                Next
                While Not parser.EndOfData
                    Dim fields As Object() = parser.ReadFields()
                    data.Rows.Add(fields.Take(data.Columns.Count).ToArray())
                End While
                Return data
            End Using
        End Function

        Friend Function ColumnNames(ByVal table As DataTable) As IEnumerable(Of String)
            Return table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)
        End Function

        Friend Function OneTable(ByVal data As DataTable) As DataSet
            Dim source As New DataSet
            source.Tables.Add(data)
            Return source
        End Function
    End Module

    ''' <summary>Delimited text of one table, fields by position into the table's columns.</summary>
    Public Class TextFile
        Public Shared Function LoadFile(ByVal filename As String, ByVal table As DataTable, Optional ByVal delimiter As Char = ControlChars.Tab, Optional ByVal quote As String = "") As Boolean
            Return Load({table}, OneTable(ReadText(New TextFieldParser(filename), table.TableName, ColumnNames(table), delimiter, quote)))
        End Function
    End Class

    ''' <summary>Xml whose elements are named after the format's tables and columns.</summary>
    Public Class XmlFile
        Public Shared Function LoadFile(ByVal filename As String, ByVal efd As EddFormatDefinition) As Boolean
            Dim source As New DataSet
            source.ReadXml(filename)
            Return Load(efd.Tables, source)
        End Function
    End Class

    ''' <summary>A workbook whose sheets are named after tables; each sheet's first row names the columns.</summary>
    Public Class ExcelFile
        Public Shared Function LoadWorkbook(ByVal filename As String, ByVal efd As EddFormatDefinition) As Boolean
            Dim source As New DataSet
            Using stream = System.IO.File.OpenRead(filename), reader = ExcelDataReader.ExcelReaderFactory.CreateReader(stream)
                Do
                    Dim data As New DataTable(reader.Name)
                    If reader.Read() Then
                        For i = 0 To reader.FieldCount - 1
                            data.Columns.Add(reader.GetValue(i)?.ToString)
                        Next
                        While reader.Read()
                            data.Rows.Add(Enumerable.Range(0, data.Columns.Count).Select(Function(i) reader.GetValue(i)).ToArray())
                        End While
                    End If
                    source.Tables.Add(data)
                Loop While reader.NextResult()
            End Using
            Return Load(efd.Tables, source)
        End Function
    End Class

    ''' <summary>A zip whose entries are tab-delimited text, each named after a table (its file name
    ''' without extension, or one ending in "." and the table's name).</summary>
    Public Class ZipFile
        Public Shared Function LoadFile(ByVal filename As String, ByVal efd As EddFormatDefinition) As Boolean
            Dim source As New DataSet
            Using archive = System.IO.Compression.ZipFile.OpenRead(filename)
                For Each table As DataTable In efd.Tables
                    Dim entry = archive.Entries.FirstOrDefault(Function(z) System.IO.Path.GetFileNameWithoutExtension(z.Name) = table.TableName OrElse
                                                                   System.IO.Path.GetFileNameWithoutExtension(z.Name).EndsWith("." & table.TableName))
                    If entry IsNot Nothing Then source.Tables.Add(ReadText(New TextFieldParser(entry.Open()), table.TableName, ColumnNames(table), ControlChars.Tab, ""))
                Next
            End Using
            Return Load(efd.Tables, source)
        End Function
    End Class

    ''' <summary>An Access database whose tables are named after the format's, read through mdb-export.</summary>
    Public Class MdbFile
        Public Shared Function LoadDatabase(ByVal filename As String, ByVal efd As EddFormatDefinition) As Boolean
            Dim source As New DataSet
            Dim present As String() = Run("mdb-tables", "-1", filename).Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
            For Each table As DataTable In efd.Tables
                If present.Contains(table.TableName) Then
                    source.Tables.Add(ReadText(New TextFieldParser(New System.IO.StringReader(Run("mdb-export", filename, table.TableName))), table.TableName, Nothing, ","c, """"))
                End If
            Next
            Return Load(efd.Tables, source)
        End Function

        Private Shared Function Run(ByVal program As String, ParamArray args As String()) As String
            Dim info As New Diagnostics.ProcessStartInfo(program, String.Join(" ", args.Select(Function(a) """" & a & """"))) With {.UseShellExecute = False, .RedirectStandardOutput = True}
            Using p As Diagnostics.Process = Diagnostics.Process.Start(info)
                Dim output As String = p.StandardOutput.ReadToEnd()
                p.WaitForExit()
                Return output
            End Using
        End Function
    End Class

End Namespace
