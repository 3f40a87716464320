Imports EarthSoft.EDP

Namespace VELTEREL.EDD_functions

    ''' <summary>
    ''' Checks on the result tables (TestResults_v1, TestResultsQC_v1) that the handler hands on.
    ''' </summary>
    Public Class Result
        Private ReadOnly _handler As EddCustomHandler

        Public Sub New(ByVal handler As EddCustomHandler)
            _handler = handler
        End Sub

        ''' <summary>
        ''' Every comma-separated, trimmed code in interpreted_qualifiers must be a row of the
        ''' package's rt_qualifier table; else ERR17 marks the column. A null value, or a package
        ''' without rt_qualifier, clears it.
        ''' </summary>
        Public Sub VerifyQualifiers(ByVal e As DataColumnChangeEventArgs)
            Dim package As DataSet = CType(e.Row.Table.DataSet, EddFormatDefinition).package
            If Not e.Row.IsNull(e.Column) AndAlso package.Tables.Contains("rt_qualifier") Then
                For Each code As String In e.Row(e.Column).ToString.Split(","c)
                    If package.Tables("rt_qualifier").Rows.Find(code.Trim) Is Nothing Then
                        _handler.AddError(e.Row, e.Column, EddErrors.ERR17)
                        Exit Sub
                    End If
                Next
            End If
            _handler.RemoveError(e.Row, e.Column, EddErrors.ERR17)
        End Sub
    End Class

End Namespace
