Imports System.IO
Imports System.Reflection

''' <summary>Chaîne de connexion ADO (OLE DB ou ODBC) selon le type de serveur de la société.</summary>
Public Class ADOTools
    ''' <param name="pServerType">le type de serveur (SAPbobsCOM.BoDataServerTypes) : HANA passe par ODBC, les autres par SQLOLEDB</param>
    Public Shared Function GetConnectionStringFromParameters(ByVal pServer As String, ByVal pServerType As Object, ByVal pLogin As String, ByVal pPassword As String, _
                                                             ByVal pAuthWin As Boolean, Optional ByVal pDB As String = Nothing) As String
        Dim Res As String
        If pServerType.ToString.ToUpper.Contains("HANA") Then
            Res = "Driver={HDBODBC};ServerNode=" & pServer & ";" & (New Common.DbConnectionStringBuilder(True) From {{"UID", pLogin}, {"PWD", pPassword}}).ConnectionString
            If pDB IsNot Nothing Then Res &= ";CS=" & pDB
            Return Res
        End If
        Res = "Provider=SQLOLEDB;Data Source=" & pServer
        Res &= If(pAuthWin, ";Integrated Security=SSPI", ";" & (New Common.DbConnectionStringBuilder From {{"User ID", pLogin}, {"Password", pPassword}}).ConnectionString)
        If pDB IsNot Nothing Then Res &= ";Initial Catalog=" & pDB
        Return Res
    End Function
End Class

''' <summary>Planification d'une tâche : exécutable quand l'intervalle (en minutes) est écoulé depuis la dernière exécution.</summary>
''' <remarks>La date est sérialisée en ticks : le SoapFormatter de Mono ne relit pas un champ Date.</remarks>
<Serializable()> Public Class ExecutionProperties
    Private LastTicks As Long
    Public IntervalMinutes As Integer = 0

    Public Property LastExecution As Date
        Get
            Return New Date(LastTicks)
        End Get
        Set(ByVal value As Date)
            LastTicks = value.Ticks
        End Set
    End Property

    Public ReadOnly Property isExecutable() As Boolean
        Get
            Return Now >= LastExecution.AddMinutes(IntervalMinutes)
        End Get
    End Property
End Class

''' <summary>Accès par réflexion aux propriétés et champs d'un objet.</summary>
Public Class ReflectorTools
    Private Const Flags As BindingFlags = BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase

    ''' <summary>La propriété ou le champ public de ce nom ; Nothing s'il n'existe pas.</summary>
    Public Shared Function GetMemberInfo(ByVal pObj As Object, ByVal pName As String) As MemberInfo
        Return If(CType(pObj.GetType.GetProperty(pName, Flags), MemberInfo), pObj.GetType.GetField(pName, Flags))
    End Function

    ''' <summary>Ecrit la valeur, convertie au type du membre, dans la propriété ou le champ.</summary>
    Public Shared Sub SetValueInMember(ByVal pObj As Object, ByVal pMember As MemberInfo, ByVal pValue As Object, ByVal pIndex As Object())
        If TypeOf pMember Is PropertyInfo Then
            Dim p As PropertyInfo = pMember
            p.SetValue(pObj, ConvertTo(pValue, p.PropertyType), pIndex)
        Else
            Dim f As FieldInfo = pMember
            f.SetValue(pObj, ConvertTo(pValue, f.FieldType))
        End If
    End Sub

    Private Shared Function ConvertTo(ByVal pValue As Object, ByVal pType As Type) As Object
        If pValue Is Nothing OrElse IsDBNull(pValue) OrElse pType.IsInstanceOfType(pValue) Then Return If(IsDBNull(pValue), Nothing, pValue)
        Return CTypeDynamic(pValue, pType)
    End Function
End Class

''' <summary>Chronomètre.</summary>
Public Class clsChrono
    Private ReadOnly sw As New Stopwatch

    ''' <param name="pStart">démarre tout de suite</param>
    ''' <param name="pWithMilliseconds">ToString affiche les millisecondes</param>
    Public Sub New(Optional ByVal pStart As Boolean = True, Optional ByVal pWithMilliseconds As Boolean = True)
        _WithMilliseconds = pWithMilliseconds
        If pStart Then sw.Start()
    End Sub
    Private ReadOnly _WithMilliseconds As Boolean

    Public ReadOnly Property ValueSeconds() As Single
        Get
            Return CSng(sw.Elapsed.TotalSeconds)
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return sw.Elapsed.ToString(If(_WithMilliseconds, "hh\:mm\:ss\.fff", "hh\:mm\:ss"))
    End Function
End Class

''' <summary>Un code et sa valeur.</summary>
Public Class Duplet
    Public Enum enTypeString
        Normal
    End Enum

    Public Code As String
    Public Value As String
    Public TypeString As enTypeString

    Public Sub New(ByVal pCode As String, ByVal pValue As String, Optional ByVal pTypeString As enTypeString = enTypeString.Normal)
        Code = pCode
        Value = pValue
        TypeString = pTypeString
    End Sub
End Class

''' <summary>Mise à jour des copies locales des fichiers d'une extension.</summary>
Public Class VersionFilesLib
    ''' <summary>
    ''' Copie les fichiers (chemins complets, ou noms relatifs au répertoire du programme) dans pSharedDirectory
    ''' quand sa version diffère de pVersion ou si pForce, puis y écrit le fichier de version.
    ''' </summary>
    Public Shared Sub UpdateSharedDirectory(ByVal pSharedDirectory As String, ByVal pFiles As Collection, ByVal pVersion As String, ByRef pErr As Exception, _
                                            ByVal pVersionFileName As String, Optional ByVal pForce As Boolean = False)
        Try
            Dim VersionFile As String = Path.Combine(pSharedDirectory, pVersionFileName)
            If Not pForce AndAlso File.Exists(VersionFile) AndAlso File.ReadAllText(VersionFile) = pVersion Then Exit Sub
            For Each f As String In pFiles
                Dim Source As String = If(Path.IsPathRooted(f), f, Path.Combine(Objets.AppPath, f))
                File.Copy(Source, Path.Combine(pSharedDirectory, Path.GetFileName(Source)), True)
            Next
            File.WriteAllText(VersionFile, pVersion)
        Catch ex As Exception
            pErr = ex
            Throw
        End Try
    End Sub

    ''' <summary>Copie dans pLocalDirectory les fichiers de pSharedDirectory absents ou plus récents.</summary>
    Public Shared Sub UpdateLocalDirectory(ByVal pSharedDirectory As String, ByVal pLocalDirectory As String, ByRef pErr As Exception)
        Try
            For Each Source As String In Directory.GetFiles(pSharedDirectory)
                Dim Dest As String = Path.Combine(pLocalDirectory, Path.GetFileName(Source))
                If Not File.Exists(Dest) OrElse File.GetLastWriteTimeUtc(Source) > File.GetLastWriteTimeUtc(Dest) Then File.Copy(Source, Dest, True)
            Next
        Catch ex As Exception
            pErr = ex
            Throw
        End Try
    End Sub
End Class
