Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' Shared helpers of the other tool classes: text and values for the SQL they build, files,
''' settings and the decryption of database values.
''' </summary>
Public Class Objets

    ''' <summary>
    ''' The text made safe inside a SQL string literal '...': each ' is doubled. With pTrim, the
    ''' leading and trailing blanks are also left out. Nothing gives "".
    ''' </summary>
    Public Shared Function StrClean(ByVal pText As String, Optional ByVal pTrim As Boolean = False) As String
        If pText Is Nothing Then Return ""
        If pTrim Then pText = pText.Trim()
        Return pText.Replace("'", "''")
    End Function

    ''' <summary>
    ''' "" for Nothing and DBNull, else the value as text; with pTrim, without its leading and
    ''' trailing blanks.
    ''' </summary>
    Public Shared Function GetStr(ByVal pValue As Object, Optional ByVal pTrim As Boolean = False) As String
        If pValue Is Nothing OrElse IsDBNull(pValue) Then Return ""
        Dim s As String = pValue.ToString()
        If pTrim Then s = s.Trim()
        Return s
    End Function

    ''' <summary>The value as a number; pDefault for Nothing, DBNull or a value that does not convert.</summary>
    Public Shared Function GetVal(ByVal pValue As Object, Optional ByVal pDefault As Double = 0) As Double
        If pValue Is Nothing OrElse IsDBNull(pValue) Then Return pDefault
        Try
            Return CDbl(pValue)
        Catch ex As Exception
            Return pDefault
        End Try
    End Function

    ''' <summary>The value as a date; pDefault for Nothing, DBNull or a value that does not convert.</summary>
    Public Shared Function GetDate(ByVal pValue As Object, ByVal pDefault As Date) As Date
        If pValue Is Nothing OrElse IsDBNull(pValue) Then Return pDefault
        Try
            Return CDate(pValue)
        Catch ex As Exception
            Return pDefault
        End Try
    End Function

    ''' <summary>
    ''' The text of a number written as a SQL number literal: spaces dropped, "," taken as the
    ''' decimal point, an exponent after a digit kept ("1E-05", as Double.ToString writes small
    ''' numbers). pKeepOtherChars keeps the characters that are not part of a number (else
    ''' they are left out); pDecimalComma reads "," as the decimal point; pEmptyAsNull gives NULL
    ''' for a text that holds no number (else 0).
    ''' </summary>
    Public Shared Function ValClean(ByVal pText As String, Optional ByVal pKeepOtherChars As Boolean = False, Optional ByVal pDecimalComma As Boolean = True, Optional ByVal pEmptyAsNull As Boolean = True) As String
        Dim sb As New StringBuilder
        For Each c As Char In If(pText, "")
            If c = " "c OrElse c = ChrW(160) Then Continue For
            If c = ","c AndAlso pDecimalComma Then c = "."c
            Dim isExponent As Boolean = (c = "E"c OrElse c = "e"c) AndAlso sb.Length > 0 AndAlso Char.IsDigit(sb(sb.Length - 1))
            If pKeepOtherChars OrElse Char.IsDigit(c) OrElse c = "."c OrElse c = "-"c OrElse c = "+"c OrElse isExponent Then sb.Append(c)
        Next
        If sb.Length = 0 Then Return If(pEmptyAsNull, "NULL", "0")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' The text with every character that is not a digit left out; each flag keeps one more
    ''' kind of character: pKeepDecimalSeparators "." and ",", pKeepSign "-" and "+", pKeepSpaces
    ''' the spaces.
    ''' </summary>
    Public Shared Function StrOnlyNums(ByVal pText As String, Optional ByVal pKeepDecimalSeparators As Boolean = False, Optional ByVal pKeepSign As Boolean = False, Optional ByVal pKeepSpaces As Boolean = False) As String
        Dim sb As New StringBuilder
        For Each c As Char In If(pText, "")
            If Char.IsDigit(c) OrElse (pKeepDecimalSeparators AndAlso (c = "."c OrElse c = ","c)) _
               OrElse (pKeepSign AndAlso (c = "-"c OrElse c = "+"c)) OrElse (pKeepSpaces AndAlso c = " "c) Then sb.Append(c)
        Next
        Return sb.ToString()
    End Function

    ''' <summary>The text without pEnd when it ends with it, else the text.</summary>
    Public Shared Function StrRemoveEnd(ByVal pText As String, ByVal pEnd As String) As String
        If pText IsNot Nothing AndAlso Not String.IsNullOrEmpty(pEnd) AndAlso pText.EndsWith(pEnd) Then
            Return pText.Substring(0, pText.Length - pEnd.Length)
        End If
        Return pText
    End Function

    ''' <summary>
    ''' A source column's name made usable as a column name in CREATE TABLE and INSERT: the
    ''' characters that cannot stand inside a bracketed identifier ([ ] ` " and control
    ''' characters) and the leading and trailing blanks left out. It may become "".
    ''' </summary>
    Public Shared Function CleanNomChamp(ByVal pName As String) As String
        Dim sb As New StringBuilder
        For Each c As Char In If(pName, "")
            If Not ("[]`""".Contains(c) OrElse Char.IsControl(c)) Then sb.Append(c)
        Next
        Return sb.ToString().Trim()
    End Function

    Public Shared Function Min(ByVal a As Double, ByVal b As Double) As Double
        Return Math.Min(a, b)
    End Function

    Public Shared Function Is64BitProcess() As Boolean
        Return IntPtr.Size = 8
    End Function

    ''' <summary>The date as dd/MM/yyyy.</summary>
    Public Shared Function Date2StrFr(ByVal pDate As Date) As String
        Return pDate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The date as the text of a SQL literal, yyyy-MM-dd HH:mm:ss, without the quotes. pDateOnly
    ''' leaves the time out; pWithMilliseconds adds .fff to the time.
    ''' </summary>
    Public Shared Function Date2SQL(ByVal pDate As Date, Optional ByVal pDateOnly As Boolean = False, Optional ByVal pWithMilliseconds As Boolean = False) As String
        Dim fmt As String = If(pDateOnly, "yyyy-MM-dd", If(pWithMilliseconds, "yyyy-MM-dd HH:mm:ss.fff", "yyyy-MM-dd HH:mm:ss"))
        Return pDate.ToString(fmt, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Appends every item of pSource to pDestination.</summary>
    Public Shared Sub CopyCol(ByVal pSource As Collection, ByVal pDestination As Collection)
        For Each o As Object In pSource
            pDestination.Add(o)
        Next
    End Sub

    ''' <summary>
    ''' Writes the table as CSV: the column names first when pIncludeHeader, then one line a row,
    ''' the values joined by pSeparator. With pStringContainer, text values stand between double
    ''' quotes, their inner double quotes doubled.
    ''' </summary>
    Public Shared Sub WriteDataTableInFile(ByVal pTable As DataTable, ByVal pWriter As StreamWriter, ByVal pSeparator As String, ByVal pIncludeHeader As Boolean, ByVal pStringContainer As Boolean)
        If pIncludeHeader Then
            pWriter.WriteLine(String.Join(pSeparator, pTable.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
        End If
        For Each row As DataRow In pTable.Rows
            Dim values As New List(Of String)
            For Each col As DataColumn In pTable.Columns
                Dim v As String = GetStr(row(col))
                If pStringContainer AndAlso col.DataType Is GetType(String) AndAlso Not IsDBNull(row(col)) Then
                    v = """" & v.Replace("""", """""") & """"
                End If
                values.Add(v)
            Next
            pWriter.WriteLine(String.Join(pSeparator, values))
        Next
    End Sub

    ''' <summary>
    ''' Writes pText into the file, appended or replacing what it held. pNewLine adds a line end
    ''' after the text; pEncoding Nothing means UTF-8.
    ''' </summary>
    Public Shared Sub FileWrite(ByVal pPath As String, ByVal pText As String, Optional ByVal pAppend As Boolean = True, Optional ByVal pNewLine As Boolean = False, Optional ByVal pEncoding As Encoding = Nothing)
        Using w As New StreamWriter(pPath, pAppend, If(pEncoding, New UTF8Encoding(False)))
            w.Write(pText)
            If pNewLine Then w.WriteLine()
        End Using
    End Sub

    ''' <summary>The current user's setting (Visual Basic's GetSetting); pDefault when it is missing.</summary>
    Public Shared Function LocalGetSetting(ByVal pApp As String, ByVal pSection As String, ByVal pKey As String, Optional ByVal pDefault As String = "") As String
        Return GetSetting(pApp, pSection, pKey, pDefault)
    End Function

    Public Shared Sub LocalSaveSetting(ByVal pApp As String, ByVal pSection As String, ByVal pKey As String, ByVal pValue As String)
        SaveSetting(pApp, pSection, pKey, pValue)
    End Sub

    ''' <summary>
    ''' A machine-wide setting, one store for every user: the registry's LocalMachine hive under
    ''' Software\pApp\pSection, or under pRootKey\pApp\pSection when pRootKey is given.
    ''' pDefault when it is missing. Under Mono this hive is the directory /etc/mono/registry,
    ''' which the process user here (root) writes; a value saved there is read by other processes.
    ''' </summary>
    Public Shared Function GlobalGetSetting(ByVal pApp As String, ByVal pSection As String, ByVal pKey As String, Optional ByVal pDefault As String = "", Optional ByVal pRootKey As String = Nothing) As String
        Using k As RegistryKey = Registry.LocalMachine.OpenSubKey(GlobalKeyPath(pApp, pSection, pRootKey))
            If k Is Nothing Then Return pDefault
            Return GetStr(k.GetValue(pKey, pDefault))
        End Using
    End Function

    Public Shared Sub GlobalSaveSetting(ByVal pApp As String, ByVal pSection As String, ByVal pKey As String, ByVal pValue As String, Optional ByVal pRootKey As String = Nothing)
        Using k As RegistryKey = Registry.LocalMachine.CreateSubKey(GlobalKeyPath(pApp, pSection, pRootKey))
            k.SetValue(pKey, pValue)
        End Using
    End Sub

    Private Shared Function GlobalKeyPath(ByVal pApp As String, ByVal pSection As String, ByVal pRootKey As String) As String
        Return If(String.IsNullOrEmpty(pRootKey), "Software", pRootKey) & "\" & pApp & "\" & pSection
    End Function

    ''' <summary>
    ''' Decrypts a database value that was encrypted with the caller's key pKey: AES (CBC, PKCS7),
    ''' its 256-bit key the SHA-256 of pKey in UTF-8, the 16-byte IV written before the cipher text,
    ''' the whole in Base64; the plain text is UTF-8. A value that does not decipher (not Base64, or
    ''' another key) is returned as it is when pReturnSourceOnError, else as "".
    ''' </summary>
    Public Shared Function StrDecrypt(ByVal pText As String, ByVal pKey As String, Optional ByVal pReturnSourceOnError As Boolean = False) As String
        Try
            Dim data As Byte() = Convert.FromBase64String(pText)
            Using aes As Aes = Aes.Create(), sha As SHA256 = SHA256.Create()
                aes.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(pKey))
                aes.IV = data.Take(16).ToArray()
                Using dec As ICryptoTransform = aes.CreateDecryptor()
                    Return Encoding.UTF8.GetString(dec.TransformFinalBlock(data, 16, data.Length - 16))
                End Using
            End Using
        Catch ex As Exception
            Return If(pReturnSourceOnError, pText, "")
        End Try
    End Function
End Class
