Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports System.Text
Imports System.Windows.Forms

''' <summary>
''' Shared helpers for text cleanup, DES string encryption, input checks, a cfg.conf key=value
''' store, mail, hourly log files, null-tolerant conversions and message boxes. Several helpers
''' catch errors and return an empty or default value, while SendMail passes its errors on.
''' </summary>
Module Util
    Enum MessageType
        Success
        Warning
        [Error]
        Confirm
        ConfirmWithCancel
    End Enum

    ''' <summary>
    ''' Drops every control character, such as tabs and line breaks, turns Chr(160) into a plain
    ''' space and trims the result, so "a\tb\r\n" becomes "ab".
    ''' </summary>
    Public Function RemoveHiddenChar(inp As String) As String
        Dim str As String = inp
        str = New String(str.Where(Function(c) Not Char.IsControl(c)).ToArray())
        str = str.Replace(Chr(160), Space(1))
        str = str.Replace(vbCr, Space(1))
        Return str.Trim()
    End Function

    ''' <summary>
    ''' Removes everything from the first startStr through the end of the last endStr, delimiters
    ''' included. For "x[a]y[b]z" with "[" and "]", nStart is 1 and nEnd is 7, so 7 characters go
    ''' and "xz" remains. The input is unchanged if either delimiter is missing or the last endStr
    ''' comes before the first startStr.
    ''' </summary>
    Public Function RemoveSubString(input As String, startStr As String, endStr As String) As String
        Dim nLen As Integer = endStr.Length
        Dim nStart As Integer = input.IndexOf(startStr)
        Dim nEnd As Integer = input.LastIndexOf(endStr)

        If nStart >= 0 And nEnd >= 0 And nEnd > nStart Then
            input = input.Remove(nStart, nEnd - nStart + nLen)
        End If

        Return input
    End Function

    ''' <summary>
    ''' Reverses EncryptBOS by decoding the Base64 and then DES-decrypting it, with the key's ASCII
    ''' bytes used as both key and IV, so both calls need the same key. DES needs exactly 8 bytes,
    ''' so a key of another length, empty input or bad Base64 ends in the catch. The catch logs to
    ''' the hourly error file and returns an empty string.
    ''' </summary>
    Public Function DecryptBOS(ByVal encryptedString As String, Optional key As String = "") As String
        ' Define DES container  
        Try
            If String.IsNullOrWhiteSpace(key) Then key = "ChangeMe"
            Dim byKey = System.Text.Encoding.ASCII.GetBytes(key)
            Dim IV = byKey
            If String.IsNullOrEmpty(encryptedString) Then
                Throw New ArgumentNullException("Null Input String")
            End If
            Dim provider As New DESCryptoServiceProvider
            Dim memoryStream As New MemoryStream(Convert.FromBase64String(encryptedString))
            Dim cryptoStream As New CryptoStream(memoryStream, provider.CreateDecryptor(byKey, IV), CryptoStreamMode.Read)
            Dim reader As New StreamReader(cryptoStream)
            Return reader.ReadToEnd
        Catch ex As Exception
            Call WriteLogs(False, "DecryptBOS", "DecryptBOS error:" & encryptedString & " - " & ex.Message, CreateLogFile(Util.LogType.ERROR), True)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Writes the text through a DES CryptoStream keyed and IV'd by the key's ASCII bytes and
    ''' returns the ciphertext as Base64. Empty input or a key that is not 8 bytes long is logged
    ''' and yields an empty string.
    ''' </summary>
    Public Function EncryptBOS(inpString As String, Optional key As String = "") As String
        Try
            If String.IsNullOrWhiteSpace(key) Then key = "ChangeMe"
            Dim byKey = System.Text.Encoding.ASCII.GetBytes(key)
            Dim IV = byKey
            If String.IsNullOrEmpty(inpString) Then
                Throw New ArgumentNullException("Null Input String")
            End If
            Dim des As New DESCryptoServiceProvider
            Dim mStream As New MemoryStream()
            Dim cStream As CryptoStream
            Dim sWriter As StreamWriter
            Dim outputString As String
            If String.IsNullOrEmpty(key) Then
                'Initialize the CryptoStream
                cStream = New CryptoStream(mStream, des.CreateEncryptor(byKey, IV), CryptoStreamMode.Write)
            Else
                Dim sTempKey As Byte() = System.Text.Encoding.ASCII.GetBytes(key)
                cStream = New CryptoStream(mStream, des.CreateEncryptor(sTempKey, sTempKey), CryptoStreamMode.Write)
            End If
            'Initialize the StreamWriter
            sWriter = New StreamWriter(cStream)

            'Write the data to the stream to encrypt it
            sWriter.Write(inpString)

            'Flush the encrypted data to the Stream and convert it to a Base64 string for output/storage
            sWriter.Flush()
            ' FlushFinalBlock writes the padded last block. It must come after the writer's Flush
            ' so that all the text has reached the cipher, and without it the output lacks its
            ' final block and cannot be decrypted.
            cStream.FlushFinalBlock()
            sWriter.Flush()

            ' GetBuffer may be longer than the data written, so only the first Length bytes are
            ' encoded.
            outputString = System.Convert.ToBase64String(mStream.GetBuffer(), 0, CInt(mStream.Length))
            Return outputString
        Catch ex As Exception
            Call WriteLogs(False, "EncryptBOS", "EncryptBOS error:" & ex.Message, CreateLogFile(Util.LogType.ERROR), True)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Encodes the bitmap as PNG in memory and returns it as a data URI string. Any failure, such
    ''' as a Nothing image, returns Nothing.
    ''' </summary>
    Public Function Base64FromBitmap(image As System.Drawing.Bitmap) As String
        Try
            Dim inMemoryCopy As New MemoryStream()
            image.Save(inMemoryCopy, System.Drawing.Imaging.ImageFormat.Png)
            Dim imageBytes As Byte() = If(inMemoryCopy IsNot Nothing, inMemoryCopy.ToArray(), Nothing)
            Return "data:image/png;base64," & Convert.ToBase64String(imageBytes)
        Catch
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Keeps only ASCII letters, digits, underscore and hyphen, so "a b.c-1" becomes "abc-1". Blank
    ''' input gives an empty string.
    ''' </summary>
    Public Function CreateSafeStr(s As String)
        Try
            If String.IsNullOrWhiteSpace(s) Then Return ""
            Return Regex.Replace(s, "[^a-zA-Z0-9_\-]", "")
        Catch ex As Exception
            Call WriteLogs(False, "CreateSafeStr", "CreateSafeStr error:" & s.ToString & " - " & ex.Message, CreateLogFile(Util.LogType.ERROR), True)
            Return ""
        End Try
    End Function

    Public Function IsValidEmailAddress(email As String) As Boolean
        If String.IsNullOrWhiteSpace(email) Then Return False
        If email.Contains(";") Or email.Contains(",") Then
            Return IsValidEmailAddress(email.Replace(",", ";").Split({";"c}, StringSplitOptions.RemoveEmptyEntries))
        Else
            Try
                Dim addr As New MailAddress(email)
            Catch
                Return False
            End Try
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns False at the first entry MailAddress rejects. An empty array gives True.
    ''' </summary>
    Public Function IsValidEmailAddress(emails As String()) As Boolean
        For Each email In emails
            Try
                Dim addr As New MailAddress(email)
            Catch
                Return False
            End Try
        Next
        Return True
    End Function

    ''' <summary>
    ''' Strips hyphens, underscores and spaces, then requires exactly 10 or 13 ASCII digits.
    ''' "0101-234-567" becomes "0101234567", which has 10 digits and passes, while 12 digits or any
    ''' letter fail.
    ''' </summary>
    Public Function IsValidTaxcode(input As String) As Boolean
        If String.IsNullOrWhiteSpace(input) Then Return False
        input = input.Replace("-", "").Replace("_", "").Replace(" ", "")
        If input.Length <> 10 And input.Length <> 13 Then Return False
        If Regex.IsMatch(input, "^[0-9]+$") Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Looks up a key in cfg.conf beside the executing assembly. Each line splits at its first "=",
    ''' so "url=a=b" yields "a=b". Keys compare case-insensitively, the first match wins and the
    ''' value is returned untrimmed. Lines without "=" are skipped, and a missing file or key gives
    ''' String.Empty.
    ''' </summary>
    Public Function Cfg_Get(key As String) As String
        Dim f = IO.Path.Combine(IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "cfg.conf")
        If Not IO.File.Exists(f) Then Return String.Empty
        Dim lns = File.ReadAllLines(f)
        For Each ln In lns
            Dim data = ln.Split({"="c}, 2)
            If data.Length > 1 Then
                If data(0).ToLower = key.ToLower Then Return data(1)
            End If
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' Stores key=value in the same cfg.conf that Cfg_Get reads. A missing file is created holding
    ''' only this pair. Otherwise every line whose key matches case-insensitively is rewritten, and
    ''' the pair is appended only if no line matched.
    ''' </summary>
    Public Sub Cfg_Set(key As String, value As String)
        Dim f = IO.Path.Combine(IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "cfg.conf")
        If Not IO.File.Exists(f) Then
            IO.File.WriteAllText(f, key & "=" & value)
        Else
            Dim lns = File.ReadAllLines(f)
            Dim found As Boolean = False
            For idx As Int16 = 0 To lns.Length - 1
                ' Only the first piece is compared, so an "=" inside an old value does not stop
                ' the key from matching.
                Dim data = lns(idx).Split("=")
                If data.Length > 1 Then
                    If data(0).ToLower = key.ToLower Then
                        lns(idx) = key & "=" & value
                        found = True
                    End If
                End If
            Next
            If Not found Then lns = lns.Concat({key & "=" & value}).ToArray()
            IO.File.WriteAllLines(f, lns)
        End If
    End Sub

    ''' <summary>
    ''' Sends one UTF-8 mail over SMTP, using user and pass as credentials. The port string converts
    ''' implicitly to the integer Port, so a non-numeric value throws. Every exception goes up to
    ''' the caller.
    ''' </summary>
    Public Sub SendMail(host As String,
                        port As String,
                        ssl As Boolean,
                        user As String,
                        pass As String,
                        toEmail As String,
                        subject As String,
                        message As String,
                        Optional cc() As String = Nothing,
                        Optional attachFilePath As String = "",
                        Optional fromMail As String = "",
                        Optional fromName As String = "")
        Try
            Dim sc As New SmtpClient
            sc.Host = host
            sc.Port = port
            sc.Credentials = New Net.NetworkCredential(user, pass)
            sc.EnableSsl = ssl

            'create message 
            Dim message_out As New MailMessage
            message_out.To.Add(toEmail)
            If cc IsNot Nothing Then
                For Each m In cc
                    message_out.CC.Add(m)
                Next
            End If

            ' A custom sender needs both fromMail and fromName. Otherwise the login user becomes
            ' the From address, shown as "Mail Sender".
            If Not String.IsNullOrEmpty(fromMail) And Not String.IsNullOrEmpty(fromName) Then
                message_out.From = New MailAddress(fromMail, fromName, System.Text.Encoding.UTF8)
            Else
                message_out.From = New MailAddress(user, "Mail Sender")
            End If

            message_out.Subject = subject
            message_out.SubjectEncoding = Encoding.UTF8
            message_out.Body = message
            message_out.BodyEncoding = Encoding.UTF8

            ' If the path is set but the file does not exist, the attachment is skipped and the
            ' mail goes without it.
            If attachFilePath <> "" AndAlso File.Exists(attachFilePath) Then
                Dim att As New Attachment(attachFilePath)
                message_out.Attachments.Add(att)
            End If
            sc.Send(message_out)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Picks the log file prefix in CreateLogFile, and WRANING writes to files named "warning".
    ''' </summary>
    Enum LogType
        POST
        SQL
        [ERROR]
        RESPONSE
        INFO
        DEBUG
        WRANING
    End Enum

    ''' <summary>
    ''' Returns logs\prefix_yyyy_MM_dd_HH.log, so each type starts a new file every hour, and
    ''' creates the folder and an empty file as needed. "logs" is a relative path, so it resolves
    ''' against the current directory. Errors are swallowed, and if building the path fails the
    ''' result is an empty string.
    ''' </summary>
    Public Function CreateLogFile(type As LogType)
        Dim sLogPath As String = ""
        Dim sLogFileName As String = "log"
        Try
            Select Case type
                Case LogType.ERROR
                    sLogFileName = "error"
                Case LogType.POST
                    sLogFileName = "post"
                Case LogType.SQL
                    sLogFileName = "sql"
                Case LogType.RESPONSE
                    sLogFileName = "response"
                Case LogType.INFO
                    sLogFileName = "info"
                Case LogType.DEBUG
                    sLogFileName = "debug"
                Case LogType.WRANING
                    sLogFileName = "warning"
            End Select

            Dim sDirPath As String = "logs"
            Directory.CreateDirectory(sDirPath)
            sLogPath = Path.Combine(sDirPath, String.Concat(sLogFileName + "_", DateTime.Now.ToString("yyyy_MM_dd_HH"), ".log"))

            If Not File.Exists(sLogPath) Then
                Try
                    File.Create(sLogPath).Close()
                Catch ex As Exception
                End Try
            End If

        Catch ex As Exception

        End Try

        Return sLogPath
    End Function

    ''' <summary>
    ''' Appends one line, creating the folder and file if they are missing. The state is "CALL" when
    ''' isExecLog is set, whatever isSuccess says, and otherwise "OK  " or "FAIL", both the same
    ''' width. Every error, such as a null action or an empty path, is swallowed. Because of this,
    ''' the catch blocks in the encryption helpers and CreateSafeStr can call it without throwing
    ''' again.
    ''' </summary>
    Public Sub WriteLogs(isSuccess As Boolean, action As String, message As String, logFilePath As String, Optional isExecLog As Boolean = False)
        Try
            action = action.ToUpper
            Dim processFileInfo As New FileInfo(logFilePath)
            processFileInfo.Directory.Create()
            If Not File.Exists(logFilePath) Then File.Create(logFilePath).Close()
            Dim stateStr As String = ""

            If isExecLog Then
                stateStr = "CALL"

            Else
                stateStr = IIf(isSuccess, "OK  ", "FAIL")
            End If

            'ex: 2018-01-01 10:00:00|- ORD |- OK/FAIL |- message
            Dim formattedMessage As String = String.Concat(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & "|-" & action & "|- " & stateStr, "|-" & message)
            Dim logWriter As StreamWriter = File.AppendText(logFilePath)
            logWriter.WriteLine(formattedMessage)
            logWriter.Close()
            logWriter = Nothing
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Builds a typed SqlParameter with the given size and stores val unchanged as its Value.
    ''' </summary>
    Public Function CreateSqlParam(name As String, dbType As SqlDbType, size As Integer, val As Object)
        Dim param As New SqlClient.SqlParameter(name, dbType, size)
        param.Value = val
        Return param
    End Function

    ''' <summary>
    ''' Returns the text after the last backslash, so "C:\a\b.txt" gives "b.txt". A path with only
    ''' forward slashes comes back whole, and a trailing backslash gives an empty string.
    ''' </summary>
    Public Function GetFileName(filePath As String) As String
        Dim filePathInfo() As String = filePath.Split("\")
        Return filePathInfo(filePathInfo.Length - 1)
    End Function

    ''' <summary>
    ''' Nothing, DBNull and whitespace-only values become an empty string. Anything else comes back
    ''' through ToString untrimmed, so " ab " stays " ab ".
    ''' </summary>
    Public Function retString(ByVal ValStr) As String
        'PURPOSE : RETURN SAFE STRING DATA IF DBNULL OR INVALID VALUE
        'INPUT : STRING VALUE, DEFAULT STRING INPUT VALUE
        'OUTPUT : CLEAN STRING VALUE OR DEFAULT STR INPUT
        If ValStr Is Nothing Then
            Return ""
        Else
            If IsDBNull(ValStr) = True Then
                Return ""
            Else
                If CStr(ValStr).Trim = "" Then
                    Return ""
                Else
                    Return ValStr.ToString
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Nothing, DBNull, blank or non-numeric values give 0, and anything else goes through CDbl.
    ''' IsNumeric and CDbl follow the current culture, so "12.5" reads as twelve and a half where
    ''' "." is the decimal separator.
    ''' </summary>
    Public Function retNumeric(ByVal ValStr) As Double
        'PURPOSE : RETURN SAFE STRING NUMERIC DATA IF DBNULL OR INVALID VALUE
        'INPUT : STRING VALUE, DEFAULT STRING INPUT VALUE
        'OUTPUT : CLEAN STRING VALUE OR DEFAULT STR INPUT
        Dim rValue As Double = 0
        If ValStr Is Nothing Then
            rValue = 0
        Else
            If IsDBNull(ValStr) = True Then
                rValue = 0
            Else
                If ValStr.ToString.Trim = "" Then
                    rValue = 0
                Else
                    If IsNumeric(ValStr) = False Then
                        rValue = 0
                    Else
                        rValue = CDbl(ValStr)
                    End If
                End If
            End If
        End If
        Return rValue
    End Function

    ''' <summary>
    ''' Nothing, DBNull and blank values give False. Numbers go through CBool, so "2" is True and
    ''' "0" is False. Other text goes through Boolean.TryParse, which accepts only "true" or "false"
    ''' in any case, so "yes" stays False.
    ''' </summary>
    Public Function retBoolean(ByVal ValStr) As Boolean
        'PURPOSE : RETURN SAFE BOOLEAN DATA IF DBNULL OR INVALID VALUE
        'INPUT : STRING VALUE, DEFAULT STRING INPUT VALUE
        'OUTPUT : CLEAN STRING VALUE OR DEFAULT STR INPUT
        Dim rValue As Boolean = False
        If ValStr Is Nothing Then
            rValue = False
        Else
            If IsDBNull(ValStr) = True Then
                rValue = False
            Else
                If ValStr.ToString.Trim = "" Then
                    rValue = False
                Else
                    If IsNumeric(ValStr) = False Then
                        Boolean.TryParse(ValStr.ToString, rValue)
                    Else
                        rValue = CBool(ValStr)
                    End If
                End If
            End If
        End If
        Return rValue
    End Function

    Public Function retNumericOfBoolvalue(ByVal ValStr As Boolean) As Double
        'PURPOSE : RETURN SAFE STRING NUMERIC DATA IF DBNULL OR INVALID VALUE
        'INPUT : STRING VALUE, DEFAULT STRING INPUT VALUE
        'OUTPUT : CLEAN STRING VALUE OR DEFAULT STR INPUT
        If ValStr = True Then
            Return 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Removes the group symbol, or the current culture's group separator when none is given. It
    ''' then turns decimalSymbol into the current culture's decimal separator and parses the result.
    ''' Non-numeric, blank, Nothing or DBNull input gives 0. Where the culture uses "." for
    ''' decimals, "1.234,5" with decimalSymbol "," and GroupSymbol "." becomes "1234,5", then
    ''' "1234.5", then 1234.5.
    ''' </summary>
    Public Function retNumericOfString(ByVal ValStr As Object, Optional ByVal decimalSymbol As String = "", Optional ByVal GroupSymbol As String = "") As Double
        'PURPOSE : RETURN SAFE STRING NUMERIC DATA IF DBNULL OR INVALID VALUE
        'INPUT : STRING VALUE, DEFAULT STRING INPUT VALUE
        'OUTPUT : CLEAN STRING VALUE OR DEFAULT STR INPUT
        Dim rValue As Double = 0
        If ValStr Is Nothing Then
            rValue = 0
        Else
            If IsDBNull(ValStr) = True Then
                rValue = 0
            Else
                If CStr(ValStr).Trim = "" Then
                    rValue = 0
                Else
                    ' The group symbol must be removed first. In the other order, a group symbol
                    ' equal to the culture's decimal separator would also strip the decimal point
                    ' just inserted.
                    If Not GroupSymbol.Trim = "" Then
                        ValStr = Replace(CStr(ValStr), GroupSymbol, "")
                    Else
                        ValStr = Replace(ValStr, Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberGroupSeparator, "")
                    End If
                    If Not decimalSymbol.Trim = "" Then
                        ValStr = Replace(CStr(ValStr), decimalSymbol, Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator)
                    End If
                    If IsNumeric(ValStr) = False Then
                        rValue = 0
                    Else
                        rValue = CDbl(ValStr)
                    End If
                End If
            End If
        End If
        Return rValue
    End Function

    ''' <summary>
    ''' Formats with the invariant culture and the pattern "#.########", which gives no group
    ''' separators and at most 8 decimals, rounded, with trailing zeros dropped. 1234.5 gives
    ''' "1234.5", 1.123456789 gives "1.12345679", and 0.5 gives ".5" because "#" prints no leading
    ''' zero. Unreadable input gives "0".
    ''' </summary>
    Public Function retNumericToString(ByVal ValStr) As String
        'PURPOSE : RETURN SAFE STRING NUMERIC DATA IF DBNULL OR INVALID VALUE
        'INPUT : STRING VALUE, DEFAULT STRING INPUT VALUE
        'OUTPUT : CLEAN STRING VALUE OR DEFAULT STR INPUT
        Dim rValue As String = "0"
        If ValStr Is Nothing Then
            rValue = "0"
        Else
            If IsDBNull(ValStr) = True Then
                rValue = "0"
            Else
                If CStr(ValStr).Trim = "" Then
                    rValue = "0"
                Else
                    If IsNumeric(ValStr) = False Then
                        rValue = "0"
                    Else
                        ' Zero is caught here because the "#" pattern would print it as an empty
                        ' string.
                        If CDbl(ValStr) = 0 Then
                            rValue = "0"
                        Else
                            rValue = String.Format(Globalization.CultureInfo.InvariantCulture, "{0:#.########}", CDbl(ValStr))
                        End If

                    End If
                End If
            End If
        End If
        Return rValue
    End Function

    ''' <summary>
    ''' Parses with the current culture's separators, then writes invariant digits, so where ","
    ''' groups thousands, "1,234.50" becomes "1234.5".
    ''' </summary>
    Public Function retNumericFormatedToString(ByVal ValStr) As String
        'PURPOSE : RETURN SAFE STRING NUMERIC DATA IF DBNULL OR INVALID VALUE
        'INPUT : STRING VALUE, DEFAULT STRING INPUT VALUE
        'OUTPUT : CLEAN STRING VALUE OR DEFAULT STR INPUT

        Return retNumericToString(retNumericOfString(ValStr))
    End Function

    ''' <summary>
    ''' Shows a modal MessageBox. Confirm gives Yes/No and ConfirmWithCancel gives Yes/No/Cancel,
    ''' both with a question icon; Warning and Error get their own icons, and Success gets the
    ''' information icon. A title passed in overrides the default, and the returned DialogResult
    ''' tells which button was pressed.
    ''' </summary>
    Public Function ShowMessage(type As MessageType, message As String, Optional title As String = "") As DialogResult
        Dim btn As MessageBoxButtons = MessageBoxButtons.OK
        Dim icon As MessageBoxIcon = MessageBoxIcon.Information
        Select Case type
            Case MessageType.Warning
                icon = MessageBoxIcon.Warning
                If String.IsNullOrEmpty(title) Then title = "Warning"
            Case MessageType.Confirm
                btn = MessageBoxButtons.YesNo
                icon = MessageBoxIcon.Question
                If String.IsNullOrEmpty(title) Then title = "Confirm"
            Case MessageType.ConfirmWithCancel
                btn = MessageBoxButtons.YesNoCancel
                icon = MessageBoxIcon.Question
                If String.IsNullOrEmpty(title) Then title = "Confirm"
            Case MessageType.Error
                icon = MessageBoxIcon.Error
                If String.IsNullOrEmpty(title) Then title = "Error"
            Case MessageType.Success
                If String.IsNullOrEmpty(title) Then title = "Success"
        End Select

        Return MessageBox.Show(message, title, btn, icon)
    End Function
End Module
