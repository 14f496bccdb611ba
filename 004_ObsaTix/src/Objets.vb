Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' Outils généraux : nettoyage de chaînes pour SQL et XML, conversions de valeurs et de dates,
''' hachage et cryptage, paramètres du registre, fichiers.
''' </summary>
Public Module Objets

    Private ReadOnly CultureFr As New CultureInfo("fr-FR")

#Region "Chaînes"
    ''' <summary>Double les apostrophes pour une chaîne SQL ; Nothing ou DBNull donne "".</summary>
    Public Function StrClean(ByVal pStr As Object, Optional ByVal pTrim As Boolean = True) As String
        Return GetStr(pStr, pTrim).Replace("'", "''")
    End Function

    ''' <summary>Echappe une valeur d'attribut ou de texte XML.</summary>
    Public Function StrCleanXML(ByVal pStr As Object) As String
        Return Security.SecurityElement.Escape(GetStr(pStr, False))
    End Function

    ''' <summary>Retire d'un XML les caractères interdits et, si demandé, sa déclaration.</summary>
    Public Function StrCleanInnerXML(ByVal pXml As String, Optional ByVal pRemoveDeclaration As Boolean = True) As String
        Dim sb As New StringBuilder
        For Each c As Char In GetStr(pXml, False)
            If c = vbTab OrElse c = vbCr OrElse c = vbLf OrElse AscW(c) >= 32 Then sb.Append(c)
        Next
        Dim Res As String = sb.ToString
        If pRemoveDeclaration AndAlso Res.StartsWith("<?xml") Then Res = Res.Substring(Res.IndexOf("?>") + 2)
        Return Res
    End Function

    ''' <summary>XML nettoyé pour la DI API : la déclaration est gardée.</summary>
    Public Function StrCleanInnerXMLForDIAPI(ByVal pXml As String) As String
        Return StrCleanInnerXML(pXml, False)
    End Function

    ''' <summary>Nom utilisable comme nom de champ ou de dossier : lettres, chiffres et _.</summary>
    Public Function CleanNomChamp(ByVal pNom As String) As String
        Dim sb As New StringBuilder
        For Each c As Char In GetStr(pNom)
            sb.Append(If(Char.IsLetterOrDigit(c) OrElse c = "_"c, c, "_"c))
        Next
        Return sb.ToString
    End Function

    ''' <summary>Remplace les caractères interdits dans un nom de fichier par _.</summary>
    Public Function CleanNomFichier(ByVal pNom As String) As String
        Dim Res As String = GetStr(pNom)
        For Each c As Char In Path.GetInvalidFileNameChars.Concat("\/:*?""<>|".ToCharArray)
            Res = Res.Replace(c, "_"c)
        Next
        Return Res
    End Function

    ''' <summary>Découpe une ligne sur le séparateur, hors des parties entre guillemets, sans les guillemets.</summary>
    Public Function StrSplitWithDblQuote(ByVal pLigne As String, ByVal pSeparator As String) As String()
        Dim Res As New List(Of String)
        Dim Champ As New StringBuilder
        Dim InQuote As Boolean = False
        For i As Integer = 0 To pLigne.Length - 1
            If pLigne(i) = """"c Then
                If InQuote AndAlso i + 1 < pLigne.Length AndAlso pLigne(i + 1) = """"c Then
                    Champ.Append(""""c)
                    i += 1
                Else
                    InQuote = Not InQuote
                End If
            ElseIf Not InQuote AndAlso String.CompareOrdinal(pLigne, i, pSeparator, 0, pSeparator.Length) = 0 Then
                Res.Add(Champ.ToString)
                Champ.Clear()
                i += pSeparator.Length - 1
            Else
                Champ.Append(pLigne(i))
            End If
        Next
        Res.Add(Champ.ToString)
        Return Res.ToArray
    End Function
#End Region

#Region "Valeurs et dates"
    ''' <summary>Texte d'une valeur ; Nothing ou DBNull donne "".</summary>
    Public Function GetStr(ByVal pVal As Object, Optional ByVal pTrim As Boolean = True) As String
        If pVal Is Nothing OrElse IsDBNull(pVal) Then Return ""
        Return If(pTrim, pVal.ToString.Trim, pVal.ToString)
    End Function

    ''' <summary>Valeur numérique ; Nothing, DBNull ou vide donne pDefault.</summary>
    Public Function GetVal(ByVal pVal As Object, Optional ByVal pDefault As Double = 0) As Double
        If GetStr(pVal) = "" Then Return pDefault
        Return xVal(pVal.ToString)
    End Function

    ''' <summary>Nombre lu avec la virgule ou le point comme séparateur décimal ; 0 si illisible.</summary>
    Public Function xVal(ByVal pStr As String) As Double
        Dim Res As Double
        Double.TryParse(GetStr(pStr).Replace(" ", "").Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, Res)
        Return Res
    End Function

    ''' <summary>Nombre écrit pour SQL ou XML (point décimal) ; une valeur vide donne NULL si pNullIfEmpty, sinon 0.</summary>
    Public Function ValClean(ByVal pVal As Object, Optional ByVal pNullIfEmpty As Boolean = False, Optional ByVal pInvariant As Boolean = True) As String
        If GetStr(pVal) = "" Then Return If(pNullIfEmpty, "NULL", "0")
        Dim v As Double = If(TypeOf pVal Is String, xVal(pVal), CDbl(pVal))
        Return v.ToString(If(pInvariant, CultureInfo.InvariantCulture, CultureInfo.CurrentCulture))
    End Function

    Public Function Max(ByVal pA As Double, ByVal pB As Double) As Double
        Return If(pA > pB, pA, pB)
    End Function

    Public Function Min(ByVal pA As Double, ByVal pB As Double) As Double
        Return If(pA < pB, pA, pB)
    End Function

    ''' <summary>Date pour une requête SQL : yyyyMMdd.</summary>
    Public Function Date2SQL(ByVal pDate As Date) As String
        Return pDate.ToString("yyyyMMdd", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Date au format français dd/MM/yyyy HH:mm:ss.</summary>
    Public Function Date2StrFr(ByVal pDate As Date) As String
        Return pDate.ToString("dd/MM/yyyy HH:mm:ss", CultureFr)
    End Function

    ''' <summary>Lit une date au format français.</summary>
    Public Function Str2DateFr(ByVal pStr As String) As Date
        Return Date.Parse(pStr, CultureFr)
    End Function
#End Region

#Region "Hachage et cryptage"
    ''' <summary>Empreinte MD5 en hexadécimal, ou sans pHexa ses 16 octets en caractères ISO-8859-1 (une clé TripleDES).</summary>
    Public Function MD5(ByVal pStr As String, Optional ByVal pHexa As Boolean = True) As String
        Dim sb As New StringBuilder
        Using h As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create
            Dim Hash As Byte() = h.ComputeHash(Encoding.UTF8.GetBytes(GetStr(pStr, False)))
            If Not pHexa Then Return Encoding.GetEncoding("ISO-8859-1").GetString(Hash)
            For Each b As Byte In Hash
                sb.Append(b.ToString("X2"))
            Next
        End Using
        Return sb.ToString
    End Function

    Private Function CryptoProvider(ByVal pKey As String) As TripleDESCryptoServiceProvider
        Dim Key(23) As Byte
        Using h As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create
            Dim Hash As Byte() = h.ComputeHash(Encoding.UTF8.GetBytes(GetStr(pKey, False)))
            Array.Copy(Hash, Key, 16)
            Array.Copy(Hash, 0, Key, 16, 8)
        End Using
        Return New TripleDESCryptoServiceProvider With {.Key = Key, .IV = New Byte(7) {}}
    End Function

    ''' <summary>Crypte une chaîne avec la clé (Triple DES, résultat en Base64).</summary>
    Public Function StrCrypt(ByVal pStr As String, ByVal pKey As String) As String
        Using p As TripleDESCryptoServiceProvider = CryptoProvider(pKey)
            Dim Data As Byte() = Encoding.UTF8.GetBytes(GetStr(pStr, False))
            Return Convert.ToBase64String(p.CreateEncryptor.TransformFinalBlock(Data, 0, Data.Length))
        End Using
    End Function

    ''' <summary>Décrypte une chaîne cryptée par StrCrypt ; en cas d'échec, lève l'erreur si pRaiseError, sinon rend "".</summary>
    Public Function StrDecrypt(ByVal pStr As String, ByVal pKey As String, Optional ByVal pRaiseError As Boolean = True) As String
        Try
            Using p As TripleDESCryptoServiceProvider = CryptoProvider(pKey)
                Dim Data As Byte() = Convert.FromBase64String(GetStr(pStr, False))
                Return Encoding.UTF8.GetString(p.CreateDecryptor.TransformFinalBlock(Data, 0, Data.Length))
            End Using
        Catch ex As Exception
            If pRaiseError Then Throw
            Return ""
        End Try
    End Function
#End Region

#Region "Registre"
    Private Function GetReg(ByVal pRoot As RegistryKey, ByVal pAppName As String, ByVal pSection As String, ByVal pKey As String, ByVal pDefault As Object, ByRef pErr As Exception) As String
        Try
            Using k As RegistryKey = pRoot.OpenSubKey("Software\" & pAppName & "\" & pSection)
                If k IsNot Nothing AndAlso k.GetValue(pKey) IsNot Nothing Then Return k.GetValue(pKey).ToString
            End Using
        Catch ex As Exception
            pErr = ex
        End Try
        Return If(pDefault Is Nothing, "", CStr(pDefault))
    End Function

    Private Sub SaveReg(ByVal pRoot As RegistryKey, ByVal pAppName As String, ByVal pSection As String, ByVal pKey As String, ByVal pValue As Object, ByRef pErr As Exception)
        Try
            Using k As RegistryKey = pRoot.CreateSubKey("Software\" & pAppName & "\" & pSection)
                k.SetValue(pKey, GetStr(pValue, False))
            End Using
        Catch ex As Exception
            pErr = ex
        End Try
    End Sub

    ''' <summary>Paramètre commun à la machine (HKLM\Software\app\section).</summary>
    Public Function GlobalGetSetting(ByVal pAppName As String, ByVal pSection As String, ByVal pKey As String, Optional ByVal pDefault As Object = "", Optional ByRef pErr As Exception = Nothing) As String
        Return GetReg(Registry.LocalMachine, pAppName, pSection, pKey, pDefault, pErr)
    End Function

    Public Sub GlobalSaveSetting(ByVal pAppName As String, ByVal pSection As String, ByVal pKey As String, ByVal pValue As Object, Optional ByRef pErr As Exception = Nothing)
        SaveReg(Registry.LocalMachine, pAppName, pSection, pKey, pValue, pErr)
    End Sub

    ''' <summary>Paramètre de l'utilisateur (HKCU\Software\app\section).</summary>
    Public Function LocalGetSetting(ByVal pAppName As String, ByVal pSection As String, ByVal pKey As String, Optional ByVal pDefault As Object = "", Optional ByRef pErr As Exception = Nothing) As String
        Return GetReg(Registry.CurrentUser, pAppName, pSection, pKey, pDefault, pErr)
    End Function

    Public Sub LocalSaveSetting(ByVal pAppName As String, ByVal pSection As String, ByVal pKey As String, ByVal pValue As Object, Optional ByRef pErr As Exception = Nothing)
        SaveReg(Registry.CurrentUser, pAppName, pSection, pKey, pValue, pErr)
    End Sub
#End Region

#Region "Fichiers"
    ''' <summary>Répertoire du programme, avec le séparateur final si pWithSeparator.</summary>
    Public Function AppPath(Optional ByVal pWithSeparator As Boolean = False) As String
        Dim Res As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar)
        Return If(pWithSeparator, Res & Path.DirectorySeparatorChar, Res)
    End Function

    ''' <summary>Lit un fichier texte ; en cas d'échec, lève l'erreur si pRaiseError, sinon la rend dans pErr et rend "".</summary>
    Public Function FileRead(ByVal pFileName As String, Optional ByVal pUnicode As Boolean = False, Optional ByVal pDetectEncoding As Boolean = True, Optional ByRef pErr As Exception = Nothing, Optional ByVal pRaiseError As Boolean = True) As String
        Try
            Using sr As New StreamReader(pFileName, If(pUnicode, Encoding.Unicode, Encoding.Default), pDetectEncoding)
                Return sr.ReadToEnd
            End Using
        Catch ex As Exception
            pErr = ex
            If pRaiseError Then Throw
            Return ""
        End Try
    End Function

    ''' <summary>Ecrit un texte dans un fichier, à la suite si pAppend ; l'erreur éventuelle est rendue dans pErr.</summary>
    Public Sub FileWrite(ByVal pFileName As String, ByVal pText As String, Optional ByVal pAppend As Boolean = True, Optional ByVal pUnicode As Boolean = False, Optional ByRef pErr As Exception = Nothing)
        Try
            Using sw As New StreamWriter(pFileName, pAppend, If(pUnicode, Encoding.Unicode, Encoding.Default))
                sw.Write(pText)
            End Using
        Catch ex As Exception
            pErr = ex
        End Try
    End Sub

    ''' <summary>Ecrit une DataTable dans un fichier texte, une ligne par enregistrement.</summary>
    Public Sub WriteDataTableInFile(ByVal pDt As DataTable, ByVal pFileName As String, Optional ByVal pSeparator As String = ";", Optional ByVal pIncludeFieldName As Boolean = False, Optional ByVal pEncoding As Encoding = Nothing, Optional ByVal pAppend As Boolean = False)
        Using sw As New StreamWriter(pFileName, pAppend, If(pEncoding, Encoding.Default))
            If pIncludeFieldName Then sw.WriteLine(String.Join(pSeparator, pDt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
            For Each r As DataRow In pDt.Rows
                sw.WriteLine(String.Join(pSeparator, r.ItemArray.Select(Function(v) GetStr(v, False))))
            Next
        End Using
    End Sub
#End Region

    ''' <summary>Libère un objet COM ; un objet qui n'est pas COM (hors Windows) n'a rien à libérer.</summary>
    Public Function ReleaseComObject(ByVal pObj As Object) As Integer
        If pObj IsNot Nothing AndAlso Runtime.InteropServices.Marshal.IsComObject(pObj) Then Return Runtime.InteropServices.Marshal.ReleaseComObject(pObj)
        Return 0
    End Function

End Module
