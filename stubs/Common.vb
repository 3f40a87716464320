' Stand-in for the host's EarthSoft.Common library (not on these machines): its logger factory, which
' hands on to log4net, and its string helper.

Namespace EarthSoft.Common

    Public Class log4net
        Public Shared Function GetLogger(ByVal type As Type) As Global.log4net.ILog
            Return Global.log4net.LogManager.GetLogger(type)
        End Function
    End Class

    Namespace Utilities
        Public Class [String]
            ''' <summary>The value's text in upper case; empty for Nothing or DBNull.</summary>
            Public Shared Function ToUpper(ByVal value As Object) As System.String
                If value Is Nothing OrElse IsDBNull(value) Then Return ""
                Return value.ToString.ToUpper
            End Function
        End Class
    End Namespace

End Namespace
