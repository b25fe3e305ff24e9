Imports System.Configuration
Imports System.IO
Imports System.Web

Public Class AppHelper
    Public Const UnRegistedPordCountLimits As Integer = 10 '设置非正式用户的产品数
    Public Const UnRegistedOnlineUsersLimits As Integer = 3

    ''' <summary>
    ''' Precision setting read from appSettings. It is 0 when the key is absent; a non-numeric value
    ''' throws on the implicit conversion to Integer.
    ''' </summary>
    Public Shared ReadOnly Property NumberDecimal() As Integer  '单位管理，处理数值运算精度
        Get
            Dim iRet As Integer = 0
            If ConfigurationManager.AppSettings("NumberDecimal") IsNot Nothing Then
                iRet = ConfigurationManager.AppSettings("NumberDecimal")
            End If
            Return iRet
        End Get
    End Property

    Public Shared ReadOnly Property DiscountDecimal() As Integer  '单位管理，处理数值运算精度
        Get
            ' Unlike NumberDecimal, the default here is 2 places when the key is missing.
            Dim iRet As Integer = 2

            If ConfigurationManager.AppSettings("DiscountDecimal") IsNot Nothing Then
                iRet = ConfigurationManager.AppSettings("DiscountDecimal")
            End If
            Return iRet
        End Get
    End Property

    ''' <summary>
    ''' Fetches UrlHash from the remote service for the stored SerialNo and saves it. With an empty
    ''' serial no call is made. Any failure of the call or the save is swallowed, so the stored
    ''' UrlHash is left as it was.
    ''' </summary>
    Public Shared Sub GetRegHashFromServer()
        Dim exec As New RainbowCartCore
        Dim serialno As String = exec.getConfig("SerialNo")
        If serialno <> "" Then
            Try
                Dim serviceAgent As New valnetec.RainbowShoppingcart
                exec.setConfig("UrlHash", serviceAgent.GetUrlHashCode(serialno))
            Catch ex As Exception
            End Try
        End If
    End Sub
    ''' <summary>
    ''' 判断是否能过正式授权
    ''' </summary>
    Public Shared Function IsRegisted() As Boolean
        ' The result is cached in Application state, so only the first call after the application
        ' starts checks the file. False is stored first, so every path that does not match stays
        ' unregistered.
        If HttpContext.Current.Application("IsRegisted") Is Nothing Then
            HttpContext.Current.Application.Add("IsRegisted", False)
            ' The marker file is named by the computed hash and sits at the application root; the
            ' bare name or the name plus ".txt" both count. Each GetUrlHash call repeats the
            ' public IP lookup in SiteUrl.
            Dim HFileName As String = HttpContext.Current.Server.MapPath(String.Format("{0}/{1}", ApplicationPath(), GetUrlHash()))
            If File.Exists(HFileName) Or File.Exists(HFileName & ".txt") Then
                Dim rc As New RainbowCartCore
                Dim hashurl As String
                hashurl = rc.getConfig("UrlHash")
                ' An empty stored UrlHash means first use: the current hash is saved and accepted.
                ' Otherwise the stored hash must equal the freshly computed one.
                If hashurl = "" Then
                    rc.setConfig("UrlHash", GetUrlHash)
                    HttpContext.Current.Application("IsRegisted") = True
                ElseIf hashurl = GetUrlHash() Then
                    HttpContext.Current.Application("IsRegisted") = True
                End If
            End If
        End If
        Return HttpContext.Current.Application("IsRegisted")
    End Function

    ''' <summary>
    ''' Creates the marker file that IsRegisted looks for, named by HCode and containing it. The
    ''' result is True if the file already exists in either form or the write succeeds, and False
    ''' only when the write throws.
    ''' </summary>
    Public Shared Function WriteHCode(ByVal HCode As String) As Boolean
        Dim HFileName As String = HttpContext.Current.Server.MapPath(String.Format("{0}/{1}", ApplicationPath(), HCode))
        If File.Exists(HFileName) Or File.Exists(HFileName & ".txt") Then
            Return True
        Else
            Try
                File.AppendAllText(HFileName, HCode)
            Catch ex As Exception
                Return False
            End Try
        End If
        Return True
    End Function

    Public Shared Function GetOnlineUsersCount() As Integer
        ' Under VB conversion rules a missing entry (Nothing) comes back as 0.
        Return HttpContext.Current.Application("OnlineUsersCount")
    End Function

    Private Shared Function GetUrlHash() As String
        Dim exec As New RainbowCartCore
        Dim serialno As String = exec.getConfig("SerialNo")
        ' Uppercase hex SHA1 of the lowercased public IP, then the serial, then the fixed text
        ' "RainbowCart". If both IP lookups fail, SiteUrl is empty and the hash depends on the
        ' serial alone.
        Return System.Web.Security.FormsAuthentication.HashPasswordForStoringInConfigFile(SiteUrl.ToLower() & serialno & "RainbowCart", "SHA1")
    End Function
    Public Shared Function ApplicationPath() As String
        Dim strPath As String = HttpContext.Current.Request.ApplicationPath
        ' A root application reports "/". It is mapped to empty so that "{0}/{1}" gives "/name"
        ' instead of "//name"; a virtual directory "/shop" gives "/shop/name".
        If strPath = "/" Then
            Return String.Empty
        Else
            Return strPath
        End If
    End Function

    ''' <summary>
    ''' Returns the server's public IP address, not a URL. The first IP-echo page is tried, then a
    ''' second one if it throws; if both throw, the outer Catch leaves the result empty.
    ''' </summary>
    Public Shared Function SiteUrl() As String
        Dim strPath As String = ""
        Try
            Try
                strPath = GetRealIP("http://checkip.dyndns.com/")
            Catch ex As Exception
                strPath = GetRealIP("http://checkrealip.com/")
            End Try

        Catch ex As Exception

        End Try
        Return strPath
    End Function

    Private Shared Function GetRealIP(ByVal url As String) As String
        Dim request As Net.WebRequest
        Dim response As Net.HttpWebResponse
        request = Net.WebRequest.Create(url)
        response = request.GetResponse()
        Dim reader As IO.Stream = response.GetResponseStream()
        Dim sr As New IO.StreamReader(reader)
        Dim strRet As String = sr.ReadToEnd
        ' Keeps the first run of four 1-3 digit groups joined by single characters. If nothing
        ' matches, Value is an empty string.
        strRet = System.Text.RegularExpressions.Regex.Match(strRet, "(\d{1,3}.){3}\d{1,3}").Value
        sr.Close()
        reader.Close()
        response.Close()
        Return strRet
    End Function
End Class
