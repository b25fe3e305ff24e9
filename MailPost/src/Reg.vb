''' <summary>
''' Stores registration values for the whole process; RegName is kept only as the SHA1 hex hash of
''' the name wrapped in fixed text, and IsAuthed is true just when RegCode equals that stored hash.
''' </summary>
Friend Class Reg
    Private Shared _RegCode As String = ""
    Private Shared _RegName As String = ""

    Public Shared WriteOnly Property RegCode() As String
        Set(ByVal Value As String)
            _RegCode = Value
        End Set
    End Property

    Public Shared WriteOnly Property RegName() As String
        Set(ByVal Value As String)
            _RegName = System.Web.Security.FormsAuthentication.HashPasswordForStoringInConfigFile(String.Format("MailPost{0}jalroNex.Net", Value), "SHA1")
        End Set
    End Property

    Public Shared ReadOnly Property IsAuthed() As Boolean
        Get
            Return _RegCode = _RegName
        End Get
    End Property

End Class
