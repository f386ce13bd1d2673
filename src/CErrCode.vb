' Keeps one error message for its owner to set, read through ErrMsg and empty with Reset_Renamed;
' the catalog reports it as LastError.
Option Strict Off
Option Explicit On

Friend Class CErrCode
    Private m_err As Short
    Private m_errMsg As String

    Public Sub Reset_Renamed()
        m_err = 0
        m_errMsg = ""
    End Sub

    Public Sub SetError(ByRef errCode As Short)
    End Sub

    Public Sub SetErrStr(ByRef msg As String)
        m_errMsg = msg
    End Sub

    Public ReadOnly Property ErrMsg() As String
        Get
            ErrMsg = m_errMsg
        End Get
    End Property
End Class
