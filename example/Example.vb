' The host's part, as a console program: format, package, handler, then a load or a pre-sampling EDD.
'   Example.exe [-w] FILE [TABLE] ...      load each FILE into one EDD (TABLE for text files; default: the file's name)
'   Example.exe [-w] presample TASK field|lab
' -w switches the suppressed warnings back on. VELTEREL_DB (an Npgsql connection string) and
' VELTEREL_FACILITY (facility id) connect the package to the database; unset, there is none.
Imports EarthSoft.Common.Data
Imports EarthSoft.EDP

Module Example
    Function Main(ByVal args As String()) As Integer
        Dim db As String = Environment.GetEnvironmentVariable("VELTEREL_DB")
        Dim connection As Connection = Nothing
        If Not String.IsNullOrEmpty(db) Then connection = New SqlConnection(db, CInt(Environment.GetEnvironmentVariable("VELTEREL_FACILITY")))
        Dim efd As New EddFormatDefinition(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VELTEREL.xsd"), New EddPackage(connection))
        Dim handler As New VELTERELHandler
        If args.Contains("-w") Then
            For Each code In {EddErrors.ERR13, EddErrors.ERR14, EddErrors.ERR50, EddErrors.ERR51}
                handler.Err.SetStatus(code, EddError.ErrorStatus.active)
            Next
            args = args.Where(Function(a) a <> "-w").ToArray()
        End If
        handler.AddDataHandlers(efd)

        If args.Length = 3 AndAlso args(0) = "presample" Then
            Console.WriteLine(handler.PopulatePreSamplingEdd(efd, efd.package, args(1), args(2)))
        ElseIf args.Length > 0 Then
            ' Each argument with an extension is a file; one without is the table of the file before it.
            For i = 0 To args.Length - 1
                If System.IO.Path.HasExtension(args(i)) Then
                    handler.Open(args(i), efd, If(i + 1 < args.Length AndAlso Not System.IO.Path.HasExtension(args(i + 1)), args(i + 1), System.IO.Path.GetFileNameWithoutExtension(args(i))))
                End If
            Next
        Else
            Console.Error.WriteLine("usage: Example.exe [-w] FILE [TABLE] ... | [-w] presample TASK field|lab")
            Return 2
        End If

        For Each table As DataTable In efd.Tables
            If table.Rows.Count = 0 Then Continue For
            Console.WriteLine("{0}: {1} rows", table.TableName, table.Rows.Count)
            For Each row As DataRow In table.Rows
                Console.WriteLine("  " & String.Join(vbTab, row.ItemArray))
            Next
        Next
        For Each item In handler.Err.Items
            Console.WriteLine("error: {0} row {1} {2} {3}: {4}", item.Row.Table.TableName, item.Row.Table.Rows.IndexOf(item.Row),
                              If(item.Column?.ColumnName, "(row)"), item.Code, handler.ErrorMessage(item.Code))
        Next
        Return 0
    End Function
End Module
