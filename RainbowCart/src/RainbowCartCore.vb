Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Collections
Imports System.Web
Imports System.Configuration




''' <summary>
''' Base page that loads an HTML template, splits it into named blocks, fills placeholders and
''' writes the result during PreRender. It also holds OleDb helpers for the Jet database, SQL
''' literal builders, access to the config table, and mail sending. Pages call InitBaseForm, then
''' SetVar and Parse for each block, and PreRender renders the main template.
''' </summary>
Public Class RainbowCartCore
       Inherits System.Web.UI.Page

   ''' <summary>
   ''' When True, GetValue, DLookUp and DSQLLookUp write Err.Description to the response.
   ''' </summary>
   Private bDebug As Boolean = False
   Private strLogin As String = "Admin"
   Private strPassword As String = "DB_PASSWORD_PLACEHOLDER"
   ''' <summary>
   ''' Field initializers run while the page is constructed, so HttpContext.Current must already
   ''' exist; BuildPath supplies the trailing backslash that the dbFolder join relies on.
   ''' </summary>
   Protected sDBPath As String = BuildPath(System.Web.HttpContext.Current.Request.PhysicalApplicationPath)

   ''' <summary>
   ''' With the application root at C:\site\ and the default dbFolder, the data source is
   ''' C:\site\App_Data\my#shop.mdb.
   ''' </summary>
   Protected strConn As Object = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sDBPath & dbFolder & "\my#shop.mdb" & ";Jet OLEDB:Database Password=" & strPassword & ";User ID=" & strLogin
   ''' <summary>
   ''' Folder of the requested file, including its separator, taken from PATH_TRANSLATED up to its
   ''' last separator, e.g. C:\site\shop\list.aspx gives C:\site\shop\; InitBaseForm loads templates
   ''' from here.
   ''' </summary>
   Protected sAppPath As String = Left(HttpContext.Current.Request("PATH_TRANSLATED"), InStrRev(HttpContext.Current.Request("PATH_TRANSLATED"), IO.Path.DirectorySeparatorChar))
   Protected Extension As String = "aspx"
   Protected TemplateExtension As String = "htm"
   Protected HTTP_REFERER As String = System.Web.HttpContext.Current.Request.ServerVariables("HTTP_REFERER")
   Protected Filename As String
   Protected RainbowCartCore_NoPermission As String = "您沒有操作這項功能的權限!!"
   Protected RainbowCartCore_Subject As String = " 忘記密碼寄送通知"
   Protected RainbowCartCore_Message As String = "您好,系統於{now}收到您要求重新寄送密碼的通知，您的密碼是 {UserPassword} 請儘快登入系統{HTTP_HOST}更改您的帳號密碼，以保障您的權益!!"
   ''' <summary>
   ''' DBlocks maps template and block names to raw text in which nested blocks are already replaced
   ''' by {name}. ParsedBlocks maps names to rendered output from SetVar or Parse. Both tables are
   ''' created by the first LoadTemplate and cleared by UnloadTemplate.
   ''' </summary>
   Private DBlocks As Hashtable
   Private ParsedBlocks As Hashtable


   Public Function BuildPath(ByVal spath As String) As String
       ' Only a backslash is checked, so a path ending in "/" also gets "\" appended.
       If Not spath.EndsWith("\") Then spath += "\"
       Return spath
   End Function

   Public ReadOnly Property dbFolder() As String
       Get
           Dim value As String = ConfigurationSettings.AppSettings("dbFolder")
           If value Is Nothing Then
               Return "App_Data"
           Else
               Return value
           End If
       End Get

   End Property


   ''' <summary>
   ''' Copies block sBlockName out of its parent into DBlocks, swaps it in the parent for
   ''' {sBlockName}, then does the same for blocks nested inside it. For example,
   ''' "a&lt;!--BeginRow--&gt;x{v}&lt;!--EndRow--&gt;b" gives Row = "x{v}" and parent "a{Row}b". If
   ''' the name is already a key, the first text is kept and only the parent is rewritten.
   ''' </summary>
   Public Sub SetBlock(ByVal sTplName, ByVal sBlockName)
       If Not DBlocks.ContainsKey(sBlockName) Then
           DBlocks.Add(sBlockName, getBlock(DBlocks.Item(sTplName), sBlockName))
       End If
       DBlocks.Item(sTplName) = replaceBlock(DBlocks.Item(sTplName), sBlockName)
       Dim sBaseName As Object = NextDBlockName(sBlockName)
       Do While Not sBaseName = ""
           SetBlock(sBlockName, sBaseName)
           sBaseName = NextDBlockName(sBlockName)
       Loop
   End Sub

   ''' <summary>
   ''' Reads the file with the system default encoding and extracts blocks until NextDBlockName
   ''' finds none. A missing file adds nothing, and loading a name that is already loaded fails in
   ''' Hashtable.Add.
   ''' </summary>
   Public Sub LoadTemplate(ByVal sPath, ByVal sName)
       Dim sBaseName As Object
       If DBlocks Is Nothing Then
           DBlocks = New Hashtable()
           ParsedBlocks = New Hashtable()
       End If
       If IO.File.Exists(sPath) Then
           DBlocks.Add(sName, IO.File.ReadAllText(sPath, System.Text.Encoding.Default))

           sBaseName = NextDBlockName(sName)
           Do While Not sBaseName = ""
               SetBlock(sName, sBaseName)
               sBaseName = NextDBlockName(sName)
           Loop
       End If

   End Sub
   ''' <summary>
   ''' Replaces the raw text without extracting any blocks from it.
   ''' </summary>
   Friend Sub UpdateTemplate(ByVal sName, ByVal newVal)
       DBlocks.Item(sName) = newVal

   End Sub

   ''' <summary>
   ''' After this call, SetVar, Parse and the other table users need another LoadTemplate first.
   ''' </summary>
   Public Sub UnloadTemplate()
       If Not DBlocks Is Nothing Then
           DBlocks = Nothing
           ParsedBlocks = Nothing
       End If
   End Sub
   Public Function GetVar(ByVal sName)
       GetVar = DBlocks.Item(sName)
   End Function

   ''' <summary>
   ''' Braces become &amp;#123; and &amp;#125;, so getNextPattern cannot see a value as a
   ''' placeholder; "{x}" still displays as {x} in a browser. A later call overwrites the earlier
   ''' value.
   ''' </summary>
   Public Sub SetVar(ByVal sName, ByVal sValue)
       If ParsedBlocks.ContainsKey(sName) Then
           ParsedBlocks.Item(sName) = Replace(Replace(sValue, "{", "&#123;"), "}", "&#125;")
       Else
           ParsedBlocks.Add(sName, Replace(Replace(sValue, "{", "&#123;"), "}", "&#125;"))
       End If

   End Sub

   ''' <summary>
   ''' Renders the raw block through ProceedTpl. With bRepeat, each call appends, which builds list
   ''' rows: SetVar the fields, then Parse("Row") for each record, and the outer {Row} receives all
   ''' the rows. Passing False replaces the previous output.
   ''' </summary>
   Public Sub Parse(ByVal sTplName, Optional ByVal bRepeat = True)
       If ParsedBlocks.ContainsKey(sTplName) Then
           If bRepeat Then
               ParsedBlocks.Item(sTplName) = ParsedBlocks.Item(sTplName) & ProceedTpl(DBlocks.Item(sTplName))
           Else
               ParsedBlocks.Item(sTplName) = ProceedTpl(DBlocks.Item(sTplName))
           End If
       Else
           ParsedBlocks.Add(sTplName, ProceedTpl(DBlocks.Item(sTplName)))
       End If

   End Sub
   ''' <summary>
   ''' Groups rows by iRepeat. A counter with remainder 0 gets sStart before its row, and remainder
   ''' iRepeat-1 gets sEnd after its row. With 3, "&lt;tr&gt;" and "&lt;/tr&gt;", counters 0 to 2
   ''' give &lt;tr&gt;r0r1r2&lt;/tr&gt;. When iRepeat is 1 both remainders are 0, so sEnd is never
   ''' added. A last group that is not full stays open.
   ''' </summary>
   Sub ParseList(ByVal sListName, ByVal sStart, ByVal sEnd, ByVal iCounter, ByVal iRepeat)


       If iCounter Mod iRepeat = 0 Then
           ParseWrapped(sListName, sStart, "")
       ElseIf iCounter Mod iRepeat = iRepeat - 1 Then
           ParseWrapped(sListName, "", sEnd)
       Else
           Parse(sListName, True)
       End If

   End Sub

   ''' <summary>
   ''' Always appends, like Parse with bRepeat, plus the prefix and suffix.
   ''' </summary>
   Private Sub ParseWrapped(ByVal sTplName, ByVal sStart, ByVal sEnd)
       If ParsedBlocks.ContainsKey(sTplName) Then
           ParsedBlocks.Item(sTplName) = ParsedBlocks.Item(sTplName) & sStart & ProceedTpl(DBlocks.Item(sTplName)) & sEnd
       Else
           ParsedBlocks.Add(sTplName, sStart & ProceedTpl(DBlocks.Item(sTplName)) & sEnd)
       End If

   End Sub

   Public Function PrintVar(ByVal sName)
       PrintVar = ParsedBlocks.Item(sName)
   End Function

   ''' <summary>
   ''' Finds the first valid {name}, replaces all of its occurrences with the ParsedBlocks entry, or
   ''' with the raw DBlocks text if there is none, and then rescans from the start. Inserted raw
   ''' blocks therefore have their own placeholders filled in turn. For example,
   ''' "&lt;b&gt;{Title}&lt;/b&gt;" after SetVar("Title","Hi") gives "&lt;b&gt;Hi&lt;/b&gt;".
   ''' </summary>
   Public Function ProceedTpl(ByVal sTpl)
       Dim sResult, sSearch, sBaseName
       sResult = sTpl
       sSearch = getNextPattern(sResult, 1)
       Do Until Len(sSearch) <= 0
           sBaseName = Mid(sSearch, 2, Len(sSearch) - 2)

           If ParsedBlocks.ContainsKey(sBaseName) Then
               sResult = Replace(sResult, sSearch, ParsedBlocks.Item(sBaseName))
           Else
               sResult = Replace(sResult, sSearch, DBlocks.Item(sBaseName))
           End If

           sSearch = getNextPattern(sResult, 1)
       Loop


       ProceedTpl = sResult

   End Function

   ''' <summary>
   ''' Returns the first "{...}" found from begin whose inside holds no space, ";", ":", "=" or "(",
   ''' so CSS or script braces are skipped. In "{a:b}{Name}" the first candidate fails and the
   ''' search resumes at its "}", returning "{Name}". If no "{" or closing "}" is found, it returns
   ''' "".
   ''' </summary>
   Public Function getNextPattern(ByVal str, ByVal begin)
       Dim iStart, iEnd, bValid
       Dim arrChars(5)
       Dim i, sResult
       iStart = InStr(begin, str, "{")

       If iStart > 0 Then
           iEnd = InStr(iStart, str, "}")
           If iEnd = 0 Then Return ""

           arrChars(1) = InStr(iStart, str, " ")
           arrChars(2) = InStr(iStart, str, ";")
           arrChars(3) = InStr(iStart, str, ":")
           arrChars(4) = InStr(iStart, str, "=")
           arrChars(5) = InStr(iStart, str, "(")
           bValid = True


           For i = 1 To 5
               ' InStr returns 0 for an absent character, which fails the "> iStart" test and so
               ' never disqualifies the candidate.
               If arrChars(i) < iEnd And arrChars(i) > iStart Then
                   bValid = False
               End If
           Next


           If bValid Then
               sResult = Mid(str, iStart, iEnd - iStart + 1)
           Else
               sResult = getNextPattern(str, iEnd)
           End If

       Else
           sResult = ""
       End If

       getNextPattern = sResult
   End Function

   ''' <summary>
   ''' 12 is the length of "&lt;!--Begin" plus "--&gt;". For
   ''' "a&lt;!--BeginRow--&gt;x{v}&lt;!--EndRow--&gt;b", iStart is 2 and iEnd is 21, so Mid(17, 4)
   ''' gives "x{v}". It uses the first occurrence of each marker and returns "" if either marker is
   ''' missing.
   ''' </summary>
   Public Function getBlock(ByVal sTemplate, ByVal sName)
       Dim iLenName, iStart, iEnd
       iLenName = Len(sName) + 12
       iStart = InStr(sTemplate, "<!--Begin" & sName & "-->")
       iEnd = InStr(sTemplate, "<!--End" & sName & "-->")

       If Not (iStart = 0 Or iEnd = 0) Then
           getBlock = Mid(sTemplate, iStart + iLenName, iEnd - iStart - iLenName)
       Else
           getBlock = ""
       End If

   End Function

   ''' <summary>
   ''' Replaces the span from the Begin marker through the End marker with {sName}. In the example
   ''' above, Left gives "a" and Right(34 - 21 - 13 + 1 = 1) gives "b", for "a{Row}b".
   ''' </summary>
   Public Function replaceBlock(ByVal sTemplate, ByVal sName)
       Dim iStart, iEnd
       iStart = InStr(sTemplate, "<!--Begin" & sName & "-->")
       iEnd = InStr(sTemplate, "<!--End" & sName & "-->")

       If Not (iStart = 0 Or iEnd = 0) Then
           replaceBlock = Left(sTemplate, iStart - 1) & "{" & sName & "}" & Right(sTemplate, Len(sTemplate) - iEnd - Len("<!--End" & sName & "-->") + 1)
       Else
           replaceBlock = sTemplate
       End If

   End Function

   ''' <summary>
   ''' Reads the name between the first "&lt;!--Begin" and the next "--&gt;" and returns it only if
   ''' a matching End marker exists. Otherwise it returns "", which stops extraction even when later
   ''' blocks are complete. A Begin with no later "--&gt;" gives Mid a negative length, which raises
   ''' an error.
   ''' </summary>
   Public Function NextDBlockName(ByVal sTemplateName)
       Dim sTemplate, iPos, iPos2, sBlockName
       sTemplate = DBlocks.Item(sTemplateName)

       iPos = InStr(sTemplate, "<!--Begin")

       If iPos > 0 Then

           iPos2 = InStr(iPos, sTemplate, "-->")
           sBlockName = Mid(sTemplate, iPos + 9, iPos2 - (iPos + 9))


           If InStr(sTemplate, "<!--End" & sBlockName & "-->") > 0 Then
               NextDBlockName = sBlockName
           Else
               NextDBlockName = ""
           End If

       Else
           NextDBlockName = ""
       End If

   End Function

   ''' <summary>
   ''' Debug dump of every raw block and then every rendered block, HTML-encoded, in Hashtable
   ''' order.
   ''' </summary>
   Public Function PrintAll()
       Dim colPB, colDB, sResult
       colPB = ParsedBlocks.Values
       colDB = DBlocks.Values

       Dim i
       sResult = "<table border=1>"
       For Each i In colDB
           sResult = sResult & "<tr><td><pre>" & ToHTML(i) & "</pre></td></tr>"
       Next
       For Each i In colPB
           sResult = sResult & "<tr><td><pre>" & ToHTML(i) & "</pre></td></tr>"
       Next
       sResult = sResult & "</table>"
       PrintAll = sResult
   End Function

   ''' <summary>
   ''' Setting Filename is what makes PreRender render; for example, "ProdList" loads sAppPath &amp;
   ''' "ProdList.htm" under the name "ProdList".
   ''' </summary>
   Public Sub InitBaseForm(ByVal sFilename As String)
       Dim sAction, sViewName, sBaseFile
       Filename = sFilename
       sFilename = Filename & "." & Extension
       sBaseFile = Filename & "." & TemplateExtension
       sAction = GetParam("FormAction")
       sViewName = GetParam("FormName")
       LoadTemplate(sAppPath & sBaseFile, Filename)
       SetVar("Extension", "aspx")

   End Sub

   ''' <summary>
   ''' CloseConnection ties the connection to the reader, so the caller must close the reader to
   ''' release it; if execution fails, the connection is closed and the error is rethrown.
   ''' </summary>
   Public Function ExecuteReader(ByVal sql As String) As OleDbDataReader
       Dim cn As OleDbConnection = New OleDbConnection(strConn)
       Dim cmd As OleDbCommand = New OleDbCommand(sql, cn)
       If cn.State = ConnectionState.Closed Then
           cn.Open()
       End If
       Try
           Return cmd.ExecuteReader(CommandBehavior.CloseConnection)
       Catch ex As Exception
           cn.Close()
           Throw
       End Try
   End Function
   ''' <summary>
   ''' Each parm item gives its name at (0) and its value at (1). OleDb binds parameters by
   ''' position, so items must follow the order of "?" marks in the SQL.
   ''' </summary>
   Public Function ExecuteReader(ByVal sql As String, ByVal parm As ArrayList) As OleDbDataReader
       Dim cn As OleDbConnection = New OleDbConnection(strConn)
       Dim cmd As OleDbCommand = New OleDbCommand(sql, cn)

       For i As Integer = 0 To parm.Count - 1
           cmd.Parameters.AddWithValue(parm(i)(0), parm(i)(1))
       Next

       If cn.State = ConnectionState.Closed Then
           cn.Open()
       End If
       Try
           Return cmd.ExecuteReader(CommandBehavior.CloseConnection)
       Catch ex As Exception
           cn.Close()
           Throw
       End Try
   End Function

   ''' <summary>
   ''' Errors are swallowed, so a failure returns 0, the same as a statement that affected no rows.
   ''' </summary>
   Public Function ExecuteNonQuery(ByVal sql As String) As Integer
       Dim retVal As Integer = 0
       Dim cn As OleDbConnection = New OleDbConnection(strConn)
       Try
           Dim cmd As OleDbCommand = New OleDbCommand(sql, cn)
           If cn.State = ConnectionState.Closed Then
               cn.Open()
           End If
           retVal = cmd.ExecuteNonQuery()
       Catch ex As Exception
       Finally
           cn.Close()
       End Try
       Return retVal
   End Function

   Public Function ExecuteNonQuery(ByVal sql As String, ByVal parm As ArrayList) As Integer
       Dim retVal As Integer
       Dim cn As OleDbConnection = New OleDbConnection(strConn)
       Try
           Dim cmd As OleDbCommand = New OleDbCommand(sql, cn)
           For i As Integer = 0 To parm.Count - 1
               cmd.Parameters.AddWithValue(parm(i)(0), parm(i)(1))
           Next
           If cn.State = ConnectionState.Closed Then
               cn.Open()
           End If
           retVal = cmd.ExecuteNonQuery()
           ' Every successful call takes at least one extra second before the connection closes.
           Threading.Thread.Sleep(1000)
       Catch ex As Exception
       Finally
           cn.Close()
       End Try
       Return retVal
   End Function
   ''' <summary>
   ''' The caller owns the connection and the transaction. The connection is opened here if it is
   ''' closed but is never closed here, and execution errors propagate.
   ''' </summary>
   Public Function ExecuteNonQuery(ByVal cn As OleDbConnection, ByVal sql As String, ByVal parm As ArrayList, ByVal transaction As OleDbTransaction) As Integer
       Dim retVal As Integer
       Dim cmd As OleDbCommand = New OleDbCommand(sql, cn)
       If Not transaction Is Nothing Then
           cmd.Transaction = transaction
       End If

       For i As Integer = 0 To parm.Count - 1
           cmd.Parameters.AddWithValue(parm(i)(0), parm(i)(1))
       Next


       If cn.State = ConnectionState.Closed Then
           cn.Open()
       End If
       Try
           retVal = cmd.ExecuteNonQuery()
       Catch ex As Exception
           Throw ' the caller rolls its transaction back
       End Try
       Threading.Thread.Sleep(1000)
       Return retVal
   End Function

   ''' <summary>
   ''' Returns Nothing on an error or when there are no rows, and DBNull.Value when the first column
   ''' is null.
   ''' </summary>
   Public Function ExecuteScalar(ByVal sql As String) As Object
       Dim retVal As Object = Nothing
       Dim cn As OleDbConnection = New OleDbConnection(strConn)
       Try
           Dim cmd As OleDbCommand = New OleDbCommand(sql, cn)
           If cn.State = ConnectionState.Closed Then
               cn.Open()
           End If
           retVal = cmd.ExecuteScalar()
       Catch ex As Exception
       Finally
           cn.Close()
       End Try
       Return retVal
   End Function


   Public Function ToBoolean(ByVal val As String) As Boolean
       If val = "" Then
           ToBoolean = False
       Else
           ' CBool accepts "True", "False" and numeric text such as "1" or "0"; any other text
           ' raises an error.
           ToBoolean = CBool(val)
       End If
   End Function

   Public Function ToHTML(ByVal strValue As String) As Object
       ' In VB, Nothing equals String.Empty, so Nothing also yields "".
       If strValue = String.Empty Then
           ToHTML = ""
       Else
           ToHTML = System.Web.HttpContext.Current.Server.HtmlEncode(strValue)
       End If
   End Function
   Public Function ToURL(ByVal strValue)
       ' Turns Nothing into "" before UrlEncode.
       If strValue = String.Empty Then
           strValue = ""
       End If

       ToURL = System.Web.HttpContext.Current.Server.UrlEncode(strValue)
   End Function
   Public Function ToBR(ByVal strValue)
       If strValue = String.Empty Then
           strValue = ""
       End If

       ' Only CRLF pairs are converted; a lone LF stays as it is.
       ToBR = Replace(strValue, vbCrLf, "<br>")
   End Function
   Public Function GetValueHTML(ByVal rs, ByVal strFieldName)
       GetValueHTML = ToHTML(GetValue(rs, strFieldName))
   End Function

   ''' <summary>
   ''' HasRows does not advance the reader, so the caller must have called Read first. DBNull
   ''' becomes "" and Booleans become "1" or "0"; a null reader or an empty field name returns "".
   ''' </summary>
   Public Function GetValue(ByVal rs As OleDbDataReader, ByVal strFieldName As String)

       If rs Is Nothing Then
           GetValue = ""
       ElseIf rs.HasRows And strFieldName <> "" Then
           Dim val As Object
           val = rs(strFieldName)

           If val Is System.DBNull.Value Then
               val = ""
           End If

           If VarType(val) = vbBoolean Then
               If CBool(val) = True Then
                   val = "1"
               Else
                   val = "0"
               End If
           End If
           GetValue = val
       Else
           GetValue = ""
       End If
       If bDebug Then HttpContext.Current.Response.Write(Err.Description)
   End Function

   ''' <summary>
   ''' The query string takes precedence over a posted form field of the same name, and a parameter
   ''' in neither returns "".
   ''' </summary>
   Public Function GetParam(ByVal ParamName As String) As String
       If Not (Request.QueryString(ParamName) Is Nothing) Then
           Return HttpContext.Current.Request.QueryString(ParamName)
       ElseIf Not (Request.Form(ParamName) Is Nothing) Then
           Return HttpContext.Current.Request.Form(ParamName)
       Else
           Return ""
       End If

   End Function

   ''' <summary>
   ''' Builds a SQL literal. An empty string or Nothing becomes the unquoted word Null. For
   ''' "Number", the value is parsed in the current culture and any comma becomes a dot, so "1,5"
   ''' under a comma-decimal culture yields 1.5; non-numeric text raises an error. Text is quoted
   ''' with apostrophes doubled, so O'Neil becomes 'O''Neil'.
   ''' </summary>
   Public Function ToSQL(ByVal [Value] As String, Optional ByVal sType As String = "Text") As Object
       'retvalue = SQL 字串
       Dim RetValue As String = [Value]

       Select Case RetValue
           Case ""
               ToSQL = "Null"
           Case Else
               If sType = "Number" Then
                   ToSQL = Replace(CDbl(RetValue), ",", ".")
               Else
                   ToSQL = "'" & Replace(RetValue, "'", "''") & "'"
               End If
       End Select
   End Function



   ''' <summary>
   ''' Joins the three fragments as given, so callers must quote values themselves, for example with
   ''' ToSQL. With On Error Resume Next, a failing step is skipped instead of raised, and no row
   ''' yields "".
   ''' </summary>
   Public Function DLookUp(ByVal Table, ByVal fName, ByVal sWhere)
       On Error Resume Next

       Dim retVal As String = ExecuteScalar("select " & fName & " from " & Table & " where " & sWhere)
       If retVal = String.Empty Then
           retVal = ""
       End If

       DLookUp = retVal
       If bDebug Then HttpContext.Current.Response.Write(Err.Description)

       On Error GoTo 0
   End Function

   Public Function DSQLLookUp(ByVal sSQL)
       On Error Resume Next
       Dim retVal As String = ExecuteScalar(sSQL)
       If retVal = String.Empty Then
           retVal = ""
       End If

       DSQLLookUp = retVal
       If bDebug Then HttpContext.Current.Response.Write(Err.Description)
       On Error GoTo 0
   End Function

   ''' <summary>
   ''' Any non-empty sVal counts as ticked. The chosen value becomes Null when empty, goes in
   ''' unquoted for "Number", and is quoted otherwise; ("on", "1", "0", "Number") gives 1.
   ''' </summary>
   Public Function getCheckBoxValue(ByVal sVal, ByVal CheckedValue, ByVal UnCheckedValue, ByVal sType)
       If sVal = String.Empty Then
           If UnCheckedValue = "" Then
               getCheckBoxValue = "Null"
           Else
               If sType = "Number" Then
                   getCheckBoxValue = UnCheckedValue
               Else
                   getCheckBoxValue = "'" & Replace(UnCheckedValue, "'", "''") & "'"
               End If
           End If
       Else
           If CheckedValue = "" Then
               getCheckBoxValue = "Null"
           Else
               If sType = "Number" Then
                   getCheckBoxValue = CheckedValue
               Else
                   getCheckBoxValue = "'" & Replace(CheckedValue, "'", "''") & "'"
               End If
           End If

       End If

   End Function
   ''' <summary>
   ''' aArr holds key and value pairs in turn. An odd UBound means an even count; otherwise, or when
   ''' no key matches, the result is "". The last matching key wins, so "0" in {"1","Yes","0","No"}
   ''' gives "No".
   ''' </summary>
   Public Function getValFromLOV(ByVal sVal, ByVal aArr)
       Dim i, sResult
       sResult = ""
       If UBound(aArr) Mod 2 = 1 Then
           For i = 0 To UBound(aArr) Step 2
               If sVal = aArr(i) Then
                   sResult = aArr(i + 1)
               End If
           Next
       End If
       getValFromLOV = sResult
   End Function

   ''' <summary>
   ''' Deletes through the COM FileSystemObject, and errors from DeleteFile are ignored.
   ''' </summary>
   Public Sub delcsvs(ByVal delfiles As Object)
       Dim Fso As Object
       Fso = Server.CreateObject("Scripting.FileSystemObject")
       On Error Resume Next
       Fso.DeleteFile(delfiles)
   End Sub

   ''' <summary>
   ''' Only the first user with that address is used, and an unknown address sends nothing and shows
   ''' nothing. A mail failure shows an alert instead of raising an error.
   ''' </summary>
   Public Sub GetForgotPassword(ByVal [email] As Object)
       Dim sql As Object

       sql = "Select UserName,UserMail,UserPassword from UserMain where UserMail=" & ToSQL([email], "Text")
       Dim dr As OleDbDataReader
       dr = ExecuteReader(sql)
       If dr.Read() Then
           Dim username, usermail, usersub, usercontent
           username = dr("UserName")
           usermail = dr("UserMail")
           usersub = getConfig("Sitename") & RainbowCartCore_Subject
           usercontent = RainbowCartCore_Message
           usercontent = Replace(usercontent, "{now}", Now)
           usercontent = Replace(usercontent, "{UserPassword}", dr("UserPassword"))
           usercontent = Replace(usercontent, "{HTTP_HOST}", HttpContext.Current.Request.ServerVariables("HTTP_HOST"))


           Try
               SendMail(username, usermail, usersub, usercontent)
           Catch ex As Exception
               messagebox("密碼無法寄出，請聯絡管理員")
           End Try
       End If
       dr.Close()
       dr = Nothing

   End Sub

   ''' <summary>
   ''' The SMTP host and login come from the config table, and an empty login name selects the
   ''' constructor without credentials. Sender and recipient are built as "name &lt;address&gt;".
   ''' </summary>
   Public Sub SendMail(ByVal MailToUserName, ByVal MailTo, ByVal Subject, ByVal Message)
       Dim MailFrom As String
       Dim SMTPServer, SMTPLoginName, SMTPPassword
       SMTPServer = getConfig("SMTPServer")
       SMTPLoginName = getConfig("SMTPLoginName")
       SMTPPassword = getConfig("SMTPPassword")
       Dim m As MailPost.MailHelper

       If SMTPLoginName <> "" Then
           m = New MailPost.MailHelper(SMTPServer, SMTPLoginName, SMTPPassword)
       Else
           m = New MailPost.MailHelper(SMTPServer)
       End If

       MailFrom = getConfig("Adm_name") & " <" & getConfig("Adm_mail") & ">"
       Dim MailToGo As String = MailToUserName & " <" & MailTo & ">"
       Try
           m.SendEmail(MailFrom, MailToGo, Subject, Message, True)
       Catch ex As Exception
           Throw ex
       End Try
   End Sub
   ''' <summary>
   ''' The first column of each row from email_sql is one recipient, and each row gets its own
   ''' late-bound CDONTS message. The reader is closed even if a send fails, which skips the
   ''' remaining rows.
   ''' </summary>
   Public Sub sendemails(ByVal email_sql, ByVal email_from, ByVal email_subject, ByVal email_body)
       Dim dr As OleDbDataReader
       dr = ExecuteReader(email_sql)
       Try
       While dr.Read()
           Dim smail
           smail = CreateObject("CDONTS.NewMail")
           smail.From = email_from
           smail.To = dr(0).ToString()
           smail.Subject = email_subject
           smail.Body = email_body
           smail.MailFormat = 0
           smail.Send()
           smail = Nothing
       End While
       Finally
       dr.Close()
       End Try
       dr = Nothing
   End Sub
   Public Function getConfig(ByVal key As String) As String
       Dim sql As String = "Select config_value from config Where config_variable=" & ToSQL(key, "Text")
       ' String.Format turns Nothing (a missing key or an error) and DBNull into "".
       Return String.Format("{0}", ExecuteScalar(sql))
   End Function
   ''' <summary>
   ''' Updates the row if the key exists and inserts one otherwise; it returns the affected row
   ''' count, which is also 0 on error.
   ''' </summary>
   Public Function setConfig(ByVal key As String, ByVal var As String) As Integer
       Dim sql As String = "Select config_value from config Where config_variable=" & ToSQL(key, "Text")
       Dim dr As OleDbDataReader = ExecuteReader(sql)
       If dr.Read() Then
           Dim sWhere As Object
           sWhere = "config_variable=" & ToSQL(key, "Text")
           sql = "update [config] set [config_value]=" & ToSQL(var, "Text")
           sql = sql & " where " & sWhere
       Else
           sql = "Insert into config(config_variable,config_value) values(" & ToSQL(key, "Text") & "," & ToSQL(var, "Text") & ")"
       End If
       dr.Close()
       dr = Nothing

       Return ExecuteNonQuery(sql)
   End Function
   ''' <summary>
   ''' Returns 0 when no product has that number.
   ''' </summary>
   Public Function AddClickTimes(ByVal ProdNum As Integer) As Integer
       Dim sWhere, sql
       sWhere = "ProdNum=" & ToSQL(ProdNum, "Number")
       sql = "update ProdMain set [ClickTimes]=[ClickTimes]+1"
       sql = sql & " where " & sWhere

       Return ExecuteNonQuery(sql)

   End Function
   ''' <summary>
   ''' The result can be leng + 3 characters long, e.g. ("abcdef", 4) gives "abcd...".
   ''' </summary>
   Public Function setlen(ByVal val As String, ByVal leng As Integer)
       If Len(val) > leng Then
           val = Left(val, leng) & "..."
       End If
       setlen = val
   End Function


   ''' <summary>
   ''' The value is cached in Session under "userkou" plus the user id. An empty id, or a user type
   ''' with no Kou row, gives 10, and a non-numeric stored value makes CSng fail.
   ''' </summary>
   Function GetUserDiscount(ByVal estore_userid As String) As Single
       If estore_userid = "" Then
           Return 10
       End If
       Dim cachedKou As String = String.Format("{0}", HttpContext.Current.Session("userkou" & estore_userid))
       If cachedKou = "" Then
           Dim sql As String = "Select UserKou From Kou Where UserType=" & "(Select UserType From UserMain Where UserId=" & ToSQL(estore_userid, "Text") & ")"
           Dim sKou As String = DSQLLookUp(sql)
           If sKou = "" Then
               sKou = "10"
           End If
           HttpContext.Current.Session("userkou" & estore_userid) = CSng(sKou)
       End If
       Return HttpContext.Current.Session("userkou" & estore_userid)

   End Function
   Public Function GetPaydefault(ByVal key) As Object
       Dim sql As Object
       sql = "Select paytype From Paydefault Where ID=" & ToSQL(key, "Number")
       GetPaydefault = DSQLLookUp(sql)
   End Function
   Sub AuthUser(ByVal url)

       ' A missing session value equals "" in VB, so anonymous visitors are redirected; Redirect
       ' ends the response.
       If HttpContext.Current.Session("estore_userid") = "" Then
           HttpContext.Current.Response.Redirect(url)
       End If

   End Sub
   Function GetMsgCount() As Integer
       GetMsgCount = CInt(DLookUp("hand", "count(1)", "isnew='1' and name=" & ToSQL(HttpContext.Current.Session("estore_userid"), "Text")))
   End Function
   ''' <summary>
   ''' Both A and B are evaluated before the call, unlike the If operator.
   ''' </summary>
   Public Function iif(ByVal rule, ByVal A, ByVal B)
       If rule Then
           Return A
       Else
           Return B
       End If
   End Function
   Function IsNull(ByVal o As Object) As Boolean
       ' Only DBNull.Value counts; Nothing returns False.
       Return (o Is DBNull.Value)
   End Function

   Public Sub messagebox(ByVal str)
       ' str goes unescaped inside a single-quoted script string, so it must contain no apostrophe
       ' or line break.
       HttpContext.Current.Response.Write("<script>alert('" & str & "');</script><noscript>" & str & "</noscript>")
   End Sub

   ''' <summary>
   ''' Pages that never called InitBaseForm keep Filename as Nothing and render as usual. Otherwise,
   ''' the main template is parsed once, replacing earlier output, and written before the page's own
   ''' markup.
   ''' </summary>
   Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
       If Filename Is Nothing Then
           Return

       End If

       Parse(Filename, False)

       Dim strOut As String = PrintVar(Filename)
       Dim strFooter As String
       Dim consultOrder As String = ""
       strFooter = vbCrLf & "<table width=""758"" align=""center""><tr><td align=""right"" style=""font: normal 9pt Arial, Helvetica, sans-serif; color:#333"">Powered by:<A href=""http://www.ZendeFen.example/RainbowCart.Net.htm"" target=""_blank"" style=""padding-left: 5px; font-weight: 500!important; color:orange"">ZendeFen</A></td></tr><tr><td align=""right"" class=""FooterWords"">" & consultOrder & "</td></tr></table>" & vbCrLf
       ' Replace inserts the footer before every "</body>". A "</body>" at position 0 fails the
       ' test, so the footer is appended at the end instead.
       If strOut.IndexOf("</body>") > 0 Then
           strOut = strOut.Replace("</body>", strFooter & "</body>")
       Else
           strOut &= strFooter
       End If

       HttpContext.Current.Response.Write(strOut)
   End Sub

End Class
