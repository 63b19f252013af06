' Stand-in for the maker's helper library IXVINOR_ClassLib (also named MG2S_ClassLib), module Objets: the
' settings kept in the registry, string / number / date helpers for SQL, XML and files, a small cipher for
' stored passwords, text files, and two small dialogs (InputBox, window size and position). Written from
' what the callers of B1-EDI ask of it.
'
' Settings: value <key> of HKEY_LOCAL_MACHINE\Software\IXVINOR\<application>\<section> (Global*) or of
' HKEY_CURRENT_USER\Software\IXVINOR\<application>\<section> (Local*), the keys some forms also read with
' Microsoft.Win32.Registry. Under Mono the registry is kept in files (/etc/mono/registry for HKLM,
' ~/.mono/registry for HKCU). The last argument of the settings functions is the registry root to use;
' Nothing (what every caller passes) means the default root above.

Imports System.IO
Imports System.Text
Imports System.Globalization
Imports System.Security.Cryptography
Imports Microsoft.Win32

Public Module Objets

#Region "Log levels"
    ' Levels of the library's own traces, as the callers name them (the program's log levels are its own).
    Public Enum eTraceType
        Erreur = 1
    End Enum

    Public Enum LogTraceType
        ERR = 1
        DEBUG = 6
    End Enum
#End Region

#Region "Settings (registry)"
    Private Const RegistryBase As String = "Software\IXVINOR"

    Private Function SectionPath(ByVal pApplication As String, ByVal pSection As String) As String
        Dim s As String = RegistryBase & "\" & pApplication
        If Not String.IsNullOrEmpty(pSection) Then s &= "\" & pSection.Trim("\"c)
        Return s
    End Function

    Private Function RootOf(ByVal pRoot As RegistryKey, ByVal pDefault As RegistryKey) As RegistryKey
        If pRoot Is Nothing Then Return pDefault
        Return pRoot
    End Function

    Private Function ReadSetting(ByVal pRoot As RegistryKey, ByVal pApplication As String, ByVal pSection As String, ByVal pKey As String, ByVal pDefault As Object) As Object
        Using k As RegistryKey = pRoot.OpenSubKey(SectionPath(pApplication, pSection), False)
            If k Is Nothing Then Return pDefault
            Dim v As Object = k.GetValue(pKey, Nothing)
            If v Is Nothing Then Return pDefault
            Return v
        End Using
    End Function

    Private Sub WriteSetting(ByVal pRoot As RegistryKey, ByVal pApplication As String, ByVal pSection As String, ByVal pKey As String, ByVal pValue As Object)
        Using k As RegistryKey = pRoot.CreateSubKey(SectionPath(pApplication, pSection))
            k.SetValue(pKey, SettingText(pValue), RegistryValueKind.String)
        End Using
    End Sub

    ' Every value is kept as text; a date is written in a form CDate reads back in any culture.
    Private Function SettingText(ByVal pValue As Object) As String
        If pValue Is Nothing OrElse IsDBNull(pValue) Then Return ""
        If TypeOf pValue Is Date Then Return CDate(pValue).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        If TypeOf pValue Is Double OrElse TypeOf pValue Is Single OrElse TypeOf pValue Is Decimal Then Return Convert.ToString(pValue, CultureInfo.CurrentCulture)
        Return CStr(pValue)
    End Function

    ''' <summary>Value of setting pKey of HKLM\Software\IXVINOR\pApplication\pSection (as text), or pDefault
    ''' (as given) when the value is not there.</summary>
    Public Function GlobalGetSetting(ByVal pApplication As String, ByVal pSection As String, ByVal pKey As String, Optional ByVal pDefault As Object = Nothing, Optional ByVal pRoot As RegistryKey = Nothing) As Object
        Return ReadSetting(RootOf(pRoot, Registry.LocalMachine), pApplication, pSection, pKey, pDefault)
    End Function

    ''' <summary>Writes setting pKey of HKLM\Software\IXVINOR\pApplication\pSection, creating the keys.</summary>
    Public Sub GlobalSaveSetting(ByVal pApplication As String, ByVal pSection As String, ByVal pKey As String, ByVal pValue As Object, Optional ByVal pRoot As RegistryKey = Nothing)
        WriteSetting(RootOf(pRoot, Registry.LocalMachine), pApplication, pSection, pKey, pValue)
    End Sub

    ''' <summary>Removes setting pKey of the section; with pWholeSection the section and what it holds.
    ''' Nothing to remove is not an error.</summary>
    Public Sub GlobalDropSetting(ByVal pApplication As String, ByVal pSection As String, ByVal pKey As String, Optional ByVal pWholeSection As Boolean = False, Optional ByVal pRoot As RegistryKey = Nothing)
        Dim root As RegistryKey = RootOf(pRoot, Registry.LocalMachine)
        If pWholeSection Then
            root.DeleteSubKeyTree(SectionPath(pApplication, pSection), False)
            Return
        End If
        Using k As RegistryKey = root.OpenSubKey(SectionPath(pApplication, pSection), True)
            If k IsNot Nothing Then k.DeleteValue(pKey, False)
        End Using
    End Sub

    ''' <summary>Names of the settings held in the section, or Nothing when the section does not exist.</summary>
    Public Function GlobalGetSettingsList(ByVal pApplication As String, ByVal pSection As String, Optional ByVal pRoot As RegistryKey = Nothing) As String()
        Using k As RegistryKey = RootOf(pRoot, Registry.LocalMachine).OpenSubKey(SectionPath(pApplication, pSection), False)
            If k Is Nothing Then Return Nothing
            Return k.GetValueNames()
        End Using
    End Function

    ''' <summary>Per-user setting: value pKey of HKCU\Software\IXVINOR\pApplication\pSection, or pDefault.</summary>
    Public Function LocalGetSetting(ByVal pApplication As String, ByVal pSection As String, ByVal pKey As String, Optional ByVal pDefault As Object = Nothing, Optional ByVal pRoot As RegistryKey = Nothing) As Object
        Return ReadSetting(RootOf(pRoot, Registry.CurrentUser), pApplication, pSection, pKey, pDefault)
    End Function

#End Region

#Region "Cipher for stored passwords"
    ' AES-256 (CBC, PKCS7) with a key derived from the caller's key text (SHA-256); a random IV is put in
    ' front of the cipher text, the whole given as Base64. The same key text gives the text back.
    Private Function KeyBytes(ByVal pKey As String) As Byte()
        Using sha As SHA256 = SHA256.Create()
            Return sha.ComputeHash(Encoding.UTF8.GetBytes(If(pKey, "")))
        End Using
    End Function

    ''' <summary>Enciphers pText with pKey (Base64 result); "" stays "".</summary>
    Public Function StrCrypt(ByVal pText As String, ByVal pKey As String) As String
        If String.IsNullOrEmpty(pText) Then Return ""
        Using aes As Aes = Aes.Create()
            aes.Key = KeyBytes(pKey)
            aes.GenerateIV()
            Using enc As ICryptoTransform = aes.CreateEncryptor()
                Dim data As Byte() = Encoding.UTF8.GetBytes(pText)
                Dim cipher As Byte() = enc.TransformFinalBlock(data, 0, data.Length)
                Dim all(aes.IV.Length + cipher.Length - 1) As Byte
                Buffer.BlockCopy(aes.IV, 0, all, 0, aes.IV.Length)
                Buffer.BlockCopy(cipher, 0, all, aes.IV.Length, cipher.Length)
                Return Convert.ToBase64String(all)
            End Using
        End Using
    End Function

    ''' <summary>Gives back the text StrCrypt enciphered with the same key. A text that is not such a cipher
    ''' text, or another key, raises an error when pRaiseError, else gives "".</summary>
    Public Function StrDecrypt(ByVal pCrypted As String, ByVal pKey As String, Optional ByVal pRaiseError As Boolean = False) As String
        If String.IsNullOrEmpty(pCrypted) Then Return ""
        Try
            Dim all As Byte() = Convert.FromBase64String(pCrypted)
            Using aes As Aes = Aes.Create()
                Dim iv(aes.BlockSize \ 8 - 1) As Byte
                If all.Length <= iv.Length Then Throw New CryptographicException("Texte chiffré trop court.")
                Buffer.BlockCopy(all, 0, iv, 0, iv.Length)
                aes.Key = KeyBytes(pKey)
                aes.IV = iv
                Using dec As ICryptoTransform = aes.CreateDecryptor()
                    Return Encoding.UTF8.GetString(dec.TransformFinalBlock(all, iv.Length, all.Length - iv.Length))
                End Using
            End Using
        Catch ex As Exception
            If pRaiseError Then Throw New Exception("StrDecrypt : impossible de déchiffrer le texte (" & ex.Message & ")", ex)
            Return ""
        End Try
    End Function
#End Region

#Region "Strings"
    ''' <summary>Text made safe inside a SQL string literal: each ' doubled. Nothing gives "".</summary>
    Public Function StrClean(ByVal pStr As Object, Optional ByVal pTrim As Boolean = False) As String
        Dim s As String = GetStr(pStr)
        If pTrim Then s = s.Trim()
        Return s.Replace("'", "''")
    End Function

    ''' <summary>Text made safe inside XML content or an attribute: &amp; &lt; &gt; " ' escaped, characters XML
    ''' does not allow dropped.</summary>
    Public Function StrCleanXML(ByVal pStr As Object) As String
        Dim s As String = GetStr(pStr)
        Dim sb As New StringBuilder(s.Length)
        For Each c As Char In s
            Select Case c
                Case "&"c : sb.Append("&amp;")
                Case "<"c : sb.Append("&lt;")
                Case ">"c : sb.Append("&gt;")
                Case """"c : sb.Append("&quot;")
                Case "'"c : sb.Append("&apos;")
                Case Else
                    If AscW(c) >= 32 OrElse c = vbTab OrElse c = vbCr OrElse c = vbLf Then sb.Append(c)
            End Select
        Next
        Return sb.ToString()
    End Function

    ''' <summary>The digits of pStr; optionally also the decimal separators (. ,), the minus sign, spaces.</summary>
    Public Function StrOnlyNums(ByVal pStr As Object, Optional ByVal pKeepDecimal As Boolean = False, Optional ByVal pKeepSign As Boolean = False, Optional ByVal pKeepSpaces As Boolean = False) As String
        Dim s As String = GetStr(pStr)
        Dim sb As New StringBuilder(s.Length)
        For Each c As Char In s
            If Char.IsDigit(c) OrElse (pKeepDecimal AndAlso (c = "."c OrElse c = ","c)) OrElse (pKeepSign AndAlso c = "-"c) OrElse (pKeepSpaces AndAlso c = " "c) Then sb.Append(c)
        Next
        Return sb.ToString()
    End Function

    ''' <summary>pStr on exactly pLength characters: cut, or padded with spaces (on the left when
    ''' pAlignRight, else on the right).</summary>
    Public Function StrFix(ByVal pStr As Object, ByVal pLength As Integer, Optional ByVal pAlignRight As Boolean = False) As String
        Dim s As String = GetStr(pStr)
        If s.Length > pLength Then Return s.Substring(0, pLength)
        If pAlignRight Then Return s.PadLeft(pLength)
        Return s.PadRight(pLength)
    End Function

    ''' <summary>Splits a CSV line on pSeparator, except inside double quotes; the quotes around a field are
    ''' removed and a doubled quote inside one gives a single quote.</summary>
    Public Function StrSplitWithDblQuote(ByVal pLine As String, ByVal pSeparator As String) As String()
        Dim res As New List(Of String)
        If pLine Is Nothing Then Return res.ToArray()
        If String.IsNullOrEmpty(pSeparator) Then Return New String() {pLine}
        Dim cur As New StringBuilder()
        Dim inQuotes As Boolean = False
        Dim i As Integer = 0
        While i < pLine.Length
            Dim c As Char = pLine(i)
            If c = """"c Then
                If inQuotes AndAlso i + 1 < pLine.Length AndAlso pLine(i + 1) = """"c Then
                    cur.Append(""""c) : i += 1
                Else
                    inQuotes = Not inQuotes
                End If
            ElseIf Not inQuotes AndAlso String.CompareOrdinal(pLine, i, pSeparator, 0, pSeparator.Length) = 0 Then
                res.Add(cur.ToString()) : cur.Clear()
                i += pSeparator.Length
                Continue While
            Else
                cur.Append(c)
            End If
            i += 1
        End While
        res.Add(cur.ToString())
        Return res.ToArray()
    End Function

    ''' <summary>A name usable as a field or file name: letters and digits kept (accents removed), anything
    ''' else becomes "_".</summary>
    Public Function CleanNomChamp(ByVal pName As Object) As String
        Dim s As String = RemoveAccents(GetStr(pName))
        Dim sb As New StringBuilder(s.Length)
        For Each c As Char In s
            If (c >= "a"c AndAlso c <= "z"c) OrElse (c >= "A"c AndAlso c <= "Z"c) OrElse Char.IsDigit(c) OrElse c = "_"c Then sb.Append(c) Else sb.Append("_"c)
        Next
        Return sb.ToString()
    End Function

    ''' <summary>A file name with the characters Windows refuses in one (\ : * ? " &lt; &gt; | and control
    ''' characters) removed; "/" is left to the caller.</summary>
    Public Function CleanNomFichier(ByVal pName As Object) As String
        Dim s As String = GetStr(pName)
        Dim sb As New StringBuilder(s.Length)
        For Each c As Char In s
            If AscW(c) < 32 OrElse "\:*?""<>|".IndexOf(c) >= 0 Then Continue For
            sb.Append(c)
        Next
        Return sb.ToString().Trim()
    End Function

    Private Function RemoveAccents(ByVal s As String) As String
        Dim d As String = s.Normalize(NormalizationForm.FormD)
        Dim sb As New StringBuilder(d.Length)
        For Each c As Char In d
            If CharUnicodeInfo.GetUnicodeCategory(c) <> UnicodeCategory.NonSpacingMark Then sb.Append(c)
        Next
        Return sb.ToString().Normalize(NormalizationForm.FormC)
    End Function

    ''' <summary>True when pMail looks like one e-mail address (name@domain.tld).</summary>
    Public Function IsStrEmailValid(ByVal pMail As String) As Boolean
        If String.IsNullOrWhiteSpace(pMail) Then Return False
        Return System.Text.RegularExpressions.Regex.IsMatch(pMail.Trim(), "^[A-Za-z0-9._%+'-]+@[A-Za-z0-9.-]+\.[A-Za-z]{2,}$")
    End Function
#End Region

#Region "Values"
    ''' <summary>Text of a value: Nothing / DBNull give "". With pTrim the text is trimmed.</summary>
    Public Function GetStr(ByVal pValue As Object, Optional ByVal pTrim As Boolean = False) As String
        If pValue Is Nothing OrElse IsDBNull(pValue) Then Return ""
        Dim s As String
        If TypeOf pValue Is Double OrElse TypeOf pValue Is Single OrElse TypeOf pValue Is Decimal Then
            s = Convert.ToString(pValue, CultureInfo.InvariantCulture)
        Else
            s = pValue.ToString()
        End If
        If pTrim Then s = s.Trim()
        Return s
    End Function

    ''' <summary>Number in a text written either way ("1 234,5", "1234.5"); what is not a number gives 0.</summary>
    Public Function xVal(ByVal pValue As Object) As Double
        If pValue Is Nothing OrElse IsDBNull(pValue) Then Return 0
        If TypeOf pValue Is Double OrElse TypeOf pValue Is Integer OrElse TypeOf pValue Is Decimal OrElse TypeOf pValue Is Single OrElse TypeOf pValue Is Long OrElse TypeOf pValue Is Short Then Return Convert.ToDouble(pValue)
        Dim s As String = pValue.ToString().Trim().Replace(" ", "").Replace(ChrW(160), "").Replace(ChrW(8239), "")
        If s = "" Then Return 0
        ' with both separators, the last one is the decimal separator
        If s.Contains(",") AndAlso s.Contains(".") Then
            If s.LastIndexOf(","c) > s.LastIndexOf("."c) Then s = s.Replace(".", "").Replace(",", ".") Else s = s.Replace(",", "")
        Else
            s = s.Replace(",", ".")
        End If
        Dim d As Double
        If Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
        Return Val(s)
    End Function

    ''' <summary>The value as a number, or pDefault when it is empty or not a number.</summary>
    Public Function GetVal(ByVal pValue As Object, ByVal pDefault As Double) As Double
        If pValue Is Nothing OrElse IsDBNull(pValue) Then Return pDefault
        If TypeOf pValue Is String Then
            Dim s As String = CStr(pValue).Trim()
            If s = "" Then Return pDefault
            Dim t As String = s.Replace(" ", "").Replace(",", ".")
            Dim d As Double
            If Not Double.TryParse(t, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return pDefault
            Return xVal(s)
        End If
        Try
            Return Convert.ToDouble(pValue, CultureInfo.InvariantCulture)
        Catch
            Return pDefault
        End Try
    End Function

    ''' <summary>A number written as a SQL literal (dot as decimal separator, no grouping).</summary>
    Public Function Double2SQL(ByVal pValue As Double) As String
        Return pValue.ToString("0.############", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>A value written as a SQL number literal (see xVal for texts). An empty value gives 0 when
    ''' pEmptyAsZero, else NULL; pWithQuotes puts the number between single quotes.</summary>
    Public Function ValClean(ByVal pValue As Object, Optional ByVal pWithQuotes As Boolean = False, Optional ByVal pEmptyAsZero As Boolean = True) As String
        If pValue Is Nothing OrElse IsDBNull(pValue) OrElse (TypeOf pValue Is String AndAlso CStr(pValue).Trim() = "") Then
            If Not pEmptyAsZero Then Return "NULL"
            pValue = 0
        End If
        Dim s As String = Double2SQL(xVal(pValue))
        If pWithQuotes Then Return "'" & s & "'"
        Return s
    End Function

    ''' <summary>A date as a SQL date literal's text in the servers' unambiguous form: yyyyMMdd (8 characters, which the
    ''' callers also write in fixed-width files and file names), with its time (" HH:mm:ss") when pWithTime and
    ''' its milliseconds (".fff") when also pWithMilliseconds.</summary>
    Public Function Date2SQL(ByVal pDate As Date, Optional ByVal pWithTime As Boolean = False, Optional ByVal pWithMilliseconds As Boolean = False) As String
        If pWithTime Then
            If pWithMilliseconds Then Return pDate.ToString("yyyyMMdd HH:mm:ss.fff", CultureInfo.InvariantCulture)
            Return pDate.ToString("yyyyMMdd HH:mm:ss", CultureInfo.InvariantCulture)
        End If
        Return pDate.ToString("yyyyMMdd", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>A date written the French way (dd/MM/yyyy, optional time HH:mm[:ss]).</summary>
    Public Function Str2DateFr(ByVal pStr As String) As Date
        Dim formats As String() = {"dd/MM/yyyy HH:mm:ss", "dd/MM/yyyy H:mm:ss", "dd/MM/yyyy HH:mm", "dd/MM/yyyy H:mm", "dd/MM/yyyy", "d/M/yyyy HH:mm:ss", "d/M/yyyy H:mm:ss", "d/M/yyyy", "dd/MM/yy HH:mm:ss", "dd/MM/yy"}
        Dim d As Date
        If Date.TryParseExact(If(pStr, "").Trim(), formats, CultureInfo.GetCultureInfo("fr-FR"), DateTimeStyles.None, d) Then Return d
        Return Date.Parse(pStr, CultureInfo.GetCultureInfo("fr-FR"))
    End Function
#End Region

#Region "Files"
    ' The callers write Windows paths; on a system whose separator is "/" the "\" are turned into "/".
    Private Function LocalPath(ByVal pPath As String) As String
        If Path.DirectorySeparatorChar = "/"c AndAlso pPath IsNot Nothing Then Return pPath.Replace("\"c, "/"c)
        Return pPath
    End Function

    ''' <summary>Writes pText to the file (appending when pAppend), creating its folder if needed. Encoding:
    ''' pEncoding, or UTF-8 when Nothing. pFlush (default) writes through at once.</summary>
    Public Sub FileWrite(ByVal pFileName As String, ByVal pText As String, Optional ByVal pAppend As Boolean = True, Optional ByVal pFlush As Boolean = True, Optional ByVal pEncoding As Encoding = Nothing)
        Dim f As String = LocalPath(pFileName)
        Dim dir As String = Path.GetDirectoryName(f)
        If Not String.IsNullOrEmpty(dir) AndAlso Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
        Using sw As New StreamWriter(f, pAppend, If(pEncoding, New UTF8Encoding(False)))
            sw.Write(pText)
            If pFlush Then sw.Flush()
        End Using
    End Sub

    ''' <summary>Text of the file (only its first line when pFirstLineOnly). Encoding: pEncoding, else found
    ''' from the byte-order mark when pDetectEncoding, else the system's default. A missing file raises an
    ''' error when pRaiseError, else gives "".</summary>
    Public Function FileRead(ByVal pFileName As String, Optional ByVal pFirstLineOnly As Boolean = False, Optional ByVal pRaiseError As Boolean = True, Optional ByVal pEncoding As Encoding = Nothing, Optional ByVal pDetectEncoding As Boolean = True) As String
        Dim f As String = LocalPath(pFileName)
        If Not File.Exists(f) Then
            If pRaiseError Then Throw New FileNotFoundException("Fichier introuvable : " & pFileName, pFileName)
            Return ""
        End If
        Using fs As New FileStream(f, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Using sr As New StreamReader(fs, If(pEncoding, Encoding.Default), pDetectEncoding)
                If pFirstLineOnly Then Return If(sr.ReadLine(), "")
                Return sr.ReadToEnd()
            End Using
        End Using
    End Function

    ''' <summary>Folder of the running program; with pWithSeparator it ends with the path separator.</summary>
    Public Function AppPath(Optional ByVal pWithSeparator As Boolean = True) As String
        Dim p As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        If pWithSeparator Then Return p & Path.DirectorySeparatorChar
        Return p
    End Function
#End Region

#Region "Dialogs"
    ''' <summary>Asks for one line of text in a small dialog; pPassword masks what is typed. Cancel gives "".</summary>
    Public Function InputBox(ByVal pPrompt As String, Optional ByVal pTitle As String = "", Optional ByVal pDefault As String = "", Optional ByVal pPassword As Boolean = False) As String
        Using f As New System.Windows.Forms.Form()
            f.Text = pTitle
            f.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
            f.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
            f.MinimizeBox = False : f.MaximizeBox = False : f.ShowInTaskbar = False
            f.ClientSize = New System.Drawing.Size(360, 110)
            Dim lbl As New System.Windows.Forms.Label() With {.Text = pPrompt, .Left = 10, .Top = 10, .Width = 340, .Height = 20}
            Dim txt As New System.Windows.Forms.TextBox() With {.Text = pDefault, .Left = 10, .Top = 35, .Width = 340}
            If pPassword Then txt.UseSystemPasswordChar = True : txt.PasswordChar = "*"c
            Dim ok As New System.Windows.Forms.Button() With {.Text = "OK", .Left = 190, .Top = 72, .Width = 75, .DialogResult = System.Windows.Forms.DialogResult.OK}
            Dim cancel As New System.Windows.Forms.Button() With {.Text = "Annuler", .Left = 275, .Top = 72, .Width = 75, .DialogResult = System.Windows.Forms.DialogResult.Cancel}
            f.Controls.AddRange(New System.Windows.Forms.Control() {lbl, txt, ok, cancel})
            f.AcceptButton = ok : f.CancelButton = cancel
            If f.ShowDialog() = System.Windows.Forms.DialogResult.OK Then Return txt.Text
            Return ""
        End Using
    End Function

    ''' <summary>Keeps the window's position, size and state in section FormsSettings of the application's
    ''' settings (per user; for every user when pAllUsers), under the form's name.</summary>
    Public Sub WinFormSaveSizePos(ByVal pForm As System.Windows.Forms.Form, ByVal pApplication As String, Optional ByVal pAllUsers As Boolean = False)
        If pForm Is Nothing Then Return
        Dim root As RegistryKey = If(pAllUsers, Registry.LocalMachine, Registry.CurrentUser)
        Dim b As System.Drawing.Rectangle = If(pForm.WindowState = System.Windows.Forms.FormWindowState.Normal, pForm.Bounds, pForm.RestoreBounds)
        WriteSetting(root, pApplication, "FormsSettings", pForm.Name & ".X", b.Left)
        WriteSetting(root, pApplication, "FormsSettings", pForm.Name & ".Y", b.Top)
        WriteSetting(root, pApplication, "FormsSettings", pForm.Name & ".W", b.Width)
        WriteSetting(root, pApplication, "FormsSettings", pForm.Name & ".H", b.Height)
        WriteSetting(root, pApplication, "FormsStates", pForm.Name, CInt(If(pForm.WindowState = System.Windows.Forms.FormWindowState.Minimized, System.Windows.Forms.FormWindowState.Normal, pForm.WindowState)))
    End Sub

    ''' <summary>Puts the window back where WinFormSaveSizePos left it (nothing when it was never saved; a
    ''' window that would be off every screen is left where it is).</summary>
    Public Sub WinFormLoadSizePos(ByVal pForm As System.Windows.Forms.Form, ByVal pApplication As String, Optional ByVal pAllUsers As Boolean = False)
        If pForm Is Nothing Then Return
        Dim root As RegistryKey = If(pAllUsers, Registry.LocalMachine, Registry.CurrentUser)
        Dim w As Object = ReadSetting(root, pApplication, "FormsSettings", pForm.Name & ".W", Nothing)
        If w Is Nothing Then Return
        Dim r As New System.Drawing.Rectangle(CInt(ReadSetting(root, pApplication, "FormsSettings", pForm.Name & ".X", pForm.Left)),
                                              CInt(ReadSetting(root, pApplication, "FormsSettings", pForm.Name & ".Y", pForm.Top)),
                                              CInt(w), CInt(ReadSetting(root, pApplication, "FormsSettings", pForm.Name & ".H", pForm.Height)))
        Dim visible As Boolean = False
        For Each s As System.Windows.Forms.Screen In System.Windows.Forms.Screen.AllScreens
            If s.WorkingArea.IntersectsWith(r) Then visible = True : Exit For
        Next
        If visible Then
            pForm.StartPosition = System.Windows.Forms.FormStartPosition.Manual
            pForm.Bounds = r
        End If
        Dim st As Integer = CInt(ReadSetting(root, pApplication, "FormsStates", pForm.Name, CInt(System.Windows.Forms.FormWindowState.Normal)))
        If st = System.Windows.Forms.FormWindowState.Maximized Then pForm.WindowState = System.Windows.Forms.FormWindowState.Maximized
    End Sub
#End Region

End Module
