Partial Public Class VELTERELHandler
    Inherits EarthSoft.EDP.EddCustomHandler

    ''' <summary>
    ''' Returns the sample_id of the target DataSet's dt_sample row whose sys_sample_code is this
    ''' row's sample code (sys_sample_code, or geo_sample_code where the EDD table has no
    ''' sys_sample_code), or -1 when none matches.
    ''' </summary>
    Public Function GetSampleId(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Integer
        Dim codeColumn As String = If(eddRow.Table.Columns.Contains("sys_sample_code"), "sys_sample_code", "geo_sample_code")
        Dim rows As DataRow() = targetRow.Table.DataSet.Tables("dt_sample").Select(String.Format("sys_sample_code = '{0}'", eddRow(codeColumn).ToString.Replace("'", "''")))
        If rows.Length > 0 Then
            Return rows(0)("sample_id")
        End If
        Return -1
    End Function

End Class

''' <summary>
''' The fields that identify a test in dt_test. Two keys with equal fields are equal.
''' </summary>
Public Class TestAlternateKey
    Public sample_id As Integer
    Public analytic_method As String
    Public fraction As String
    Public test_type As String
    Public analysis_date As Date

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim other As TestAlternateKey = TryCast(obj, TestAlternateKey)
        Return other IsNot Nothing AndAlso sample_id = other.sample_id AndAlso analysis_date = other.analysis_date AndAlso
            String.Equals(analytic_method, other.analytic_method) AndAlso String.Equals(fraction, other.fraction) AndAlso
            String.Equals(test_type, other.test_type)
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return sample_id Xor analysis_date.GetHashCode
    End Function
End Class
