''' <summary>
''' The ProgId lets COM clients create this class by the name Email_NET.Email. It only holds
''' recipient, subject and body; nothing here validates or sends them.
''' </summary>
<System.Runtime.InteropServices.ProgId("Email_NET.Email")> _
Public Class Email
    Private sTo As String
    Private sSubject As String
    Private sBody As String
    Public Property Email_To() As String
        Get

            Email_To = sTo

        End Get
        Set(ByVal Value As String)

            sTo = Value

        End Set
    End Property
    Public Property Email_Subject() As String
        Get

            Email_Subject = sSubject

        End Get
        Set(ByVal Value As String)

            sSubject = Value

        End Set
    End Property
    Public Property Email_Body() As String
        Get

            Email_Body = sBody

        End Get
        Set(ByVal Value As String)

            sBody = Value

        End Set
    End Property
End Class
