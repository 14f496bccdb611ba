Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Imports System.Data.OleDb
Imports System.Reflection
Imports SAPbobsCOM
Imports System.Data


Imports ObsaTix

Imports System.ComponentModel


Partial Public Class SBOTools

    Partial Public Class DI

        Partial Public Class Documents


            ''' <summary>
            ''' Permet de fabriquer un objet de type "Documents" (Facture, Bon de Livraison, ...) avec les caractéristiques NON modifiables par programme depuis un objet "Documents" existant.
            ''' Note : Les lignes du document seront recréées. Seules les quantités relevées dans le document d'origine seront respectées.
            ''' </summary>
            ''' <param name="pDocSource">Document d'origine à recopier</param>
            ''' <param name="pDocDest">Document destination à corriger pour relever les caractéristiques non modifiables par programme présentes dans le document d'origine</param>
            ''' <returns>TRUE s'il y a eu au moins une modification du document cible ; sinon FALSE.</returns>
            ''' <remarks>NOTE : Le document pDocDest doit avoir été au préalable vidé ("set doc=sbocomp.getbizobject..." suffit. Pas de "doc.add"). 
            ''' Attention : les champs de ligne et les champs d'entête de ligne ("utilisateur") ne sont pas copiés. Il faut les copier manuellement.
            ''' </remarks>
            Public Shared Function CorrigeDocFromSource(ByVal pDocSource As SAPbobsCOM.Documents, ByRef pDocDest As SAPbobsCOM.Documents, Optional ByVal pDoNotUpdateSalesTree As Boolean = False) As Boolean
                Dim tsLignesDocLines As SAPbobsCOM.Document_Lines = pDocSource.Lines

                Dim tdLignesDocLines As SAPbobsCOM.Document_Lines = pDocDest.Lines

                Dim LoopUtil As Integer
                Dim nbLinesInSource As Integer
                Dim LastInserted As Integer
                Dim ModifyDone As Boolean

                LastInserted = 0

                nbLinesInSource = tsLignesDocLines.Count

                ' LoopUtil is the current position in the destination lines. LoopInc walks the
                ' source lines.
                LoopUtil = 0 ' POINTEUR DANS DEST

                ModifyDone = False ' AUTORISE LA MODIFICATION

                Dim ExcludeProperties As String()
                Const cKstrExcludeProperties = "LineVendor;ReturnCost;EnableReturnCost"


                Dim tabPropertyInfo As System.Reflection.PropertyInfo
                Dim tabPropertyType As System.Type = System.Type.GetType("SAPbobsCOM.Document_Lines,Interop.SAPbobsCOM", False, True)

                SBOTools.AddLog("CorrigeDoc : DocSource.Lines.Count=" & tsLignesDocLines.Count.ToString & ", DocDest.Lines.Count=" & tdLignesDocLines.Count.ToString, BoMessageTypes.mt_Debug)

                ExcludeProperties = {}

                Try
                    ' An exclusion list read from the parameter table replaces the default
                    ' list. The default list is used only when the query throws. An empty
                    ' result splits into a single empty entry, which matches no property name.
                    Dim prof As String = SBOTools.GetSelect("Select ""U_CORRDOC_EXCL"" from ""@IXVINOR_SBOTPARAMS""")

                    ExcludeProperties = prof.Split(";"c)
                Catch ex As Exception
                    SBOTools.AddLog("Impossible de récupérer les champs à exclure du CorrigeDocFromSource ([@IXVINOR_SBOTPARAMS].U_CorrDoc_Excl). Exclusion automatique de " & cKstrExcludeProperties & ". : " & ex.Message, BoMessageTypes.mt_Warning)

                    ExcludeProperties = cKstrExcludeProperties.Split(";"c)
                End Try
                Dim lstPropIsNotToMod As New ArrayList

                ' Entries are trimmed and upper-cased so that they can be compared with
                ' pName.ToUpper.
                For Each z As String In ExcludeProperties
                    lstPropIsNotToMod.Add(z.Trim.ToUpper)
                Next z

                ' doUpdatePslTree keeps its value from one source line to the next. Only a
                ' sales-tree parent line or a non-component line resets it, so component
                ' (iIngredient) lines use the flag set by the most recent parent line.
                Dim doUpdatePslTree As Boolean = False

                For LoopInc As Integer = 0 To nbLinesInSource - 1
                    Dim MonChronotsinDocdest As New clsChrono(True, True)
                    Dim MonChronoModifs As New clsChrono(True, True)

                    SBOTools.AddLog("CorrigeDoc : Ligne #" & LoopInc.ToString & " : DocSource.SetCurrentLine", BoMessageTypes.mt_Debug)
                    tsLignesDocLines.SetCurrentLine(LoopInc)

                    SBOTools.AddLog("CorrigeDoc : Ligne #" & LoopInc.ToString & " : DocDest.SetCurrentLine", BoMessageTypes.mt_Debug)
                    tdLignesDocLines.SetCurrentLine(LoopUtil)

                    ' The destination is walked with its own pointer (LoopUtil). Destination
                    ' lines are removed until one carries the same ItemCode as the current
                    ' source line, compared case-insensitively. After Delete the next line
                    ' slides into position LoopUtil, so the pointer moves only when a line is
                    ' skipped.
                    While tdLignesDocLines.ItemCode.ToUpper <> tsLignesDocLines.ItemCode.ToUpper AndAlso LoopUtil < tdLignesDocLines.Count
                        SBOTools.AddLog("Suppr ligne " & tdLignesDocLines.LineNum.ToString & " (VisOrder=" & tdLignesDocLines.VisualOrder.ToString & ") ItemCodeSource=" & tsLignesDocLines.ItemCode & ", ItemCodeDest=" & tdLignesDocLines.ItemCode & ", Qte=" & tdLignesDocLines.Quantity.ToString & ", TreeType=" & tdLignesDocLines.TreeType.ToString, BoMessageTypes.mt_Debug)

                        ' Bill-of-materials component lines are never deleted. They are
                        ' stepped over, so they stay in the destination and shift the pairing
                        ' of later lines.
                        If tdLignesDocLines.TreeType = SAPbobsCOM.BoItemTreeTypes.iIngredient Then
                            SBOTools.AddLog("Impossible de supprimer une ligne avec un TreeType=iIngredient ; on saute la ligne (#" & tdLignesDocLines.LineNum.ToString & ", ItemCode=" & tdLignesDocLines.ItemCode & ")", BoMessageTypes.mt_Warning)

                            LoopUtil += 1
                        Else
                            tdLignesDocLines.Delete()
                        End If

                        If LoopUtil < tdLignesDocLines.Count Then
                            tdLignesDocLines.SetCurrentLine(LoopUtil)
                        End If

                        ' Every deletion or skipped component counts as a change in the return
                        ' value.
                        ModifyDone = True
                    End While

                    ' The ItemCode goes through StrClean before it is put into the SQL text.
                    ' The flag is set only when the query returns "1", that is, when
                    ' OADM.TreePricOn is 'N' and OITT has no row for this code with HideComp =
                    ' 'Y'.
                    If tdLignesDocLines.TreeType = SAPbobsCOM.BoItemTreeTypes.iSalesTree AndAlso SBOTools.GetSelect("Select 1 from oadm where ""TreePricOn""= 'N' and Not exists(Select 1 from OITT where ""HideComp""='Y' and ""Code""= '" & ObsaTix.Objets.StrClean(tdLignesDocLines.ItemCode, False) & "')") = "1" Then
                        doUpdatePslTree = True
                    ElseIf tdLignesDocLines.TreeType <> SAPbobsCOM.BoItemTreeTypes.iIngredient Then
                        doUpdatePslTree = False
                    End If

                    Dim sngTimeMD As Double = 0
                    Dim sngTimeSet As Double = 0

                    ' With pDoNotUpdateSalesTree set, the standard properties of parent and
                    ' component lines are left as they are. The user fields below are still
                    ' copied for every line.
                    If Not pDoNotUpdateSalesTree OrElse Not (tdLignesDocLines.TreeType = BoItemTreeTypes.iSalesTree OrElse tdLignesDocLines.TreeType = BoItemTreeTypes.iIngredient) Then
                        ' LIT ET COMPARE LES PROPRIETES
                        For Each tabPropertyInfo In tabPropertyType.GetInterface("IDocument_Lines").GetProperties
                            Dim pName As String = tabPropertyInfo.Name

                            ' Properties whose names start with "Base" (the link to a base
                            ' document) are never copied.
                            If pName.StartsWith("Base") Then
                                Continue For
                            End If

                            Dim doModProp As Boolean = True

                            ' This is a substring test against the whole constant string, not
                            ' a match on list entries. Any property whose upper-cased name
                            ' occurs inside "LINEVENDOR;RETURNCOST;ENABLERETURNCOST" is never
                            ' copied, whatever the parameter table holds.
                            If cKstrExcludeProperties.ToUpper.Contains(pName.ToUpper) Then
                                doModProp = False
                            End If

                            ' The configured exclusion list works in opposite directions for
                            ' parents and components. On an iSalesTree line it applies only
                            ' when doUpdatePslTree is True. On an iIngredient line it applies
                            ' only when doUpdatePslTree is False.
                            If doModProp AndAlso tdLignesDocLines.TreeType = BoItemTreeTypes.iSalesTree Then ' Propriétés uniquement pour le code parent (iSalesTree)
                                If doUpdatePslTree AndAlso lstPropIsNotToMod.Contains(pName.ToUpper) Then
                                    doModProp = False
                                End If
                            End If

                            If doModProp AndAlso tdLignesDocLines.TreeType = BoItemTreeTypes.iIngredient AndAlso Not doUpdatePslTree Then
                                If lstPropIsNotToMod.Contains(pName.ToUpper) Then
                                    doModProp = False
                                End If
                            End If


                            If doModProp Then
                                ' Only properties that can be both read and written are
                                ' considered.
                                If tabPropertyInfo.CanRead AndAlso tabPropertyInfo.CanWrite Then


                                    ' Properties typed as other SAPbobsCOM objects
                                    ' (sub-collections) are skipped. SAPbobsCOM types whose
                                    ' names start with "Bo" or end with "Enum" are kept and
                                    ' copied as values.
                                    If tabPropertyInfo.PropertyType.ToString.StartsWith("SAPbobsCOM") AndAlso (Not (tabPropertyInfo.PropertyType.ToString.StartsWith("SAPbobsCOM.Bo")) AndAlso Not tabPropertyInfo.PropertyType.ToString.EndsWith("Enum")) Then
                                        Continue For
                                    End If
                                    Try
                                        Dim MonChrono As New clsChrono(True, True)
                                        Dim ValueSource As Object
                                        Dim ValueDest As Object

                                        ValueSource = tabPropertyType.GetInterface("IDocument_Lines").GetProperty(tabPropertyInfo.Name).GetValue(tsLignesDocLines, Nothing)
                                        sngTimeMD += MonChrono.ValueSeconds
                                        Dim ValueSource2 As String
                                        ValueSource2 = CType(ValueSource, String)

                                        Try
                                            MonChrono.ToString()

                                            ValueDest = tabPropertyType.GetInterface("IDocument_Lines").GetProperty(tabPropertyInfo.Name).GetValue(tdLignesDocLines, Nothing)
                                            Dim ValueDest2 As String
                                            ValueDest2 = CType(ValueDest, String)
                                            sngTimeMD += MonChrono.ValueSeconds

                                            ' Once ModifyDone is True it stays True, so this
                                            ' comparison only matters while no change has been
                                            ' seen yet. Both values are compared as text after
                                            ' CType to String. A conversion failure lands in the
                                            ' outer Catch and is logged as a source read error.
                                            If Not ModifyDone AndAlso ValueDest2 = ValueSource2 Then ' VALEURS IDENTIQUES
                                                ModifyDone = False
                                            Else ' VALEURS différENTES
                                                ModifyDone = True
                                            End If

                                            Try
                                                ' A source value whose text is empty or "0" is never
                                                ' written. A destination field therefore cannot be
                                                ' cleared or reset to zero here, even though the
                                                ' difference still sets ModifyDone.
                                                If ValueSource IsNot Nothing AndAlso Not ValueSource.ToString = "" AndAlso Not ValueSource.ToString = "0" Then
                                                    tabPropertyType.GetInterface("IDocument_Lines").GetProperty(tabPropertyInfo.Name).SetValue(tdLignesDocLines, ValueSource, Nothing)
                                                    sngTimeSet += MonChrono.ValueSeconds
                                                End If
                                            Catch ex As Exception
                                                ' A failed write is logged and the loop goes on with
                                                ' the next property. One bad property does not stop
                                                ' the copy.
                                                SBOTools.AddLog("CorrigeDocFromSource : Impossible d'affecter la valeur " & ValueSource.ToString & " à la propriété " & pName & " : " & ex.Message, BoMessageTypes.mt_Error)
                                            End Try
                                        Catch ex As Exception
                                            SBOTools.AddLog("CorrigeDocFromSource : Impossible de lire le champ Document_Lines." & pName & " du document destination : " & ex.Message, BoMessageTypes.mt_Error)
                                        End Try
                                    Catch ex As Exception
                                        SBOTools.AddLog("CorrigeDocFromSource : Impossible de lire le champ Document_Lines." & pName & " du document source : " & ex.Message, BoMessageTypes.mt_Error)
                                    End Try
                                End If
                            End If
                        Next
                    End If

                    ' COLONNES UTILISATEUR
                    Dim ufLinesDocSource As SAPbobsCOM.Fields = tsLignesDocLines.UserFields.Fields
                    Dim ufLinesDocDest As SAPbobsCOM.Fields = tdLignesDocLines.UserFields.Fields

                    ' User fields are copied by position, not by name. Source and destination
                    ' lines must expose the same fields in the same order, and the destination
                    ' needs at least as many as the source. A failure here is not caught.
                    For ColsInc As Integer = 0 To ufLinesDocSource.Count - 1
                        ufLinesDocDest.Item(ColsInc).Value = ufLinesDocSource.Item(ColsInc).Value
                    Next

                    ' The source line has been paired with the destination line at LoopUtil,
                    ' so the next source line is compared with the following destination line.
                    LoopUtil += 1
                    If LoopUtil < tdLignesDocLines.Count Then
                        tdLignesDocLines.SetCurrentLine(LoopUtil)
                    End If
                Next
                ' Destination lines left over after the last source line are removed, except
                ' components, which are skipped. Example: 3 source lines and 5 matching-order
                ' destination lines with no components leaves LoopUtil at 3, and the last two
                ' are deleted.
                While LoopUtil < tdLignesDocLines.Count ' S'IL RESTE DES LIGNES DWT-DETAIL
                    SBOTools.AddLog("CorrigeDoc : Suppr ligne en trop #" & LoopUtil.ToString, BoMessageTypes.mt_Debug)

                    tdLignesDocLines.SetCurrentLine(LoopUtil)

                    If tdLignesDocLines.TreeType = SAPbobsCOM.BoItemTreeTypes.iIngredient Then
                        SBOTools.AddLog("CorrigeDoc : Suppr ligne en trop #" & LoopUtil.ToString & ", ItemCode=" & tdLignesDocLines.ItemCode & " : Impossible ; composant de nomenclature", BoMessageTypes.mt_Warning)

                        LoopUtil += 1
                    Else
                        SBOTools.AddLog("CorrigeDoc : Suppr ligne en trop #" & LoopUtil.ToString & ", ItemCode=" & tdLignesDocLines.ItemCode, BoMessageTypes.mt_Debug)

                        tdLignesDocLines.Delete()

                        ModifyDone = True
                    End If
                End While

                '--------------
                ' SPECIAL LINES  
                Dim tdLigneSpeDocSpecLines As SAPbobsCOM.IDocument_SpecialLines = pDocDest.SpecialLines
                Dim tsLigneSpeDocSpecLines As SAPbobsCOM.IDocument_SpecialLines = pDocSource.SpecialLines

                ' Only the special lines present in both documents are compared, by position.
                Dim nbLines As Integer = CInt(ObsaTix.Objets.Min(tdLigneSpeDocSpecLines.Count, tsLigneSpeDocSpecLines.Count))

                For LoopInc As Integer = 0 To nbLines - 1
                    tdLigneSpeDocSpecLines.SetCurrentLine(LoopInc)
                    tsLigneSpeDocSpecLines.SetCurrentLine(LoopInc)

                    If tdLigneSpeDocSpecLines.AfterLineNumber <> tsLigneSpeDocSpecLines.AfterLineNumber Then
                        tdLigneSpeDocSpecLines.AfterLineNumber = tsLigneSpeDocSpecLines.AfterLineNumber

                        ModifyDone = True
                    End If
                Next

                ' True if any line was deleted or skipped, any copied property differed, or a
                ' special line's AfterLineNumber was changed.
                Return ModifyDone
            End Function

            Public Shared Sub ClearLines(ByRef pDoc As SAPbobsCOM.Documents)
                ' Lines are always removed from position 0. The last line is handled
                ' separately so that a document with no lines is left untouched.
                Do Until pDoc.Lines.Count <= 1
                    pDoc.Lines.SetCurrentLine(0)
                    pDoc.Lines.Delete()
                Loop

                If pDoc.Lines.Count > 0 Then
                    pDoc.Lines.SetCurrentLine(0)
                    pDoc.Lines.Delete()
                End If
            End Sub

            Public Shared Sub RemoveFisrtLines(ByRef pDoc As SAPbobsCOM.Documents, ByVal pCount As Integer)
                Dim numberOfLines As Integer = pDoc.Lines.Count - pCount
                Do Until pDoc.Lines.Count <= numberOfLines
                    pDoc.Lines.SetCurrentLine(0)
                    pDoc.Lines.Delete()
                Loop

            End Sub 'RemoveFisrtLines(pDoc As SAPbobsCOM.Documents, pCount As Integer)

            ''' <summary>
            ''' Met à jour les adresses de livraison et facturation du document cible SBO à partir du document passé en paramètre.
            ''' </summary>
            ''' <param name="pBaseDoc">Document source servant de base pour les données d'adresses</param>
            ''' <param name="ptargetDoc">Document cible (à mettre à jour)</param>
            Public Shared Function UpdateAdressesfromBaseDocument(ByRef pBaseDoc As SAPbobsCOM.Documents, ByRef ptargetDoc As SAPbobsCOM.Documents, Optional ByVal pCheck_billTo As Boolean = True, Optional ByVal pCheck_ShipTo As Boolean = True) As Integer
                Dim baseAddressExtension As SAPbobsCOM.AddressExtension = pBaseDoc.AddressExtension
                Dim targetAddressExtension As SAPbobsCOM.AddressExtension = ptargetDoc.AddressExtension
                Dim doUpdate As Boolean = False

                ' The decision to copy depends only on the Address2 text. When the base
                ' document has a ShipToCity, the structured ship-to fields are copied instead
                ' of the Address2 text.
                If pCheck_ShipTo AndAlso pBaseDoc.Address2 <> ptargetDoc.Address2 Then
                    doUpdate = True

                    If baseAddressExtension.ShipToCity <> "" Then
                        targetAddressExtension.ShipToAddress2 = baseAddressExtension.ShipToAddress2
                        targetAddressExtension.ShipToAddress3 = baseAddressExtension.ShipToAddress3
                        targetAddressExtension.ShipToBlock = baseAddressExtension.ShipToBlock
                        targetAddressExtension.ShipToBuilding = baseAddressExtension.ShipToBuilding
                        targetAddressExtension.ShipToCity = baseAddressExtension.ShipToCity
                        targetAddressExtension.ShipToCountry = baseAddressExtension.ShipToCountry
                        targetAddressExtension.ShipToCounty = baseAddressExtension.ShipToCounty
                        targetAddressExtension.ShipToGlobalLocationNumber = baseAddressExtension.ShipToGlobalLocationNumber
                        targetAddressExtension.ShipToState = baseAddressExtension.ShipToState
                        targetAddressExtension.ShipToStreet = baseAddressExtension.ShipToStreet
                        targetAddressExtension.ShipToStreetNo = baseAddressExtension.ShipToStreetNo
                        targetAddressExtension.ShipToZipCode = baseAddressExtension.ShipToZipCode
                    Else ' SINON, l'adresse est saisie en mono-ligne ("Shipto" standard).
                        ptargetDoc.Address2 = pBaseDoc.Address2
                    End If
                End If

                If pCheck_billTo AndAlso pBaseDoc.Address <> ptargetDoc.Address Then
                    doUpdate = True

                    ' As for ship-to: the structured bill-to fields are copied only when the
                    ' base document has a BillToCity. Otherwise the Address text is copied.
                    If baseAddressExtension.BillToCity <> "" Then
                        ' L'adresse est saisie en mode "Multi lignes". On colle ici toutes les lignes d'adresses du document initial dans la (les) "mémo(s)".

                        targetAddressExtension.BillToAddress2 = baseAddressExtension.BillToAddress2
                        targetAddressExtension.BillToAddress3 = baseAddressExtension.BillToAddress3
                        targetAddressExtension.BillToBlock = baseAddressExtension.BillToBlock
                        targetAddressExtension.BillToBuilding = baseAddressExtension.BillToBuilding
                        targetAddressExtension.BillToCity = baseAddressExtension.BillToCity
                        targetAddressExtension.BillToCountry = baseAddressExtension.BillToCountry
                        targetAddressExtension.BillToCounty = baseAddressExtension.BillToCounty
                        targetAddressExtension.BillToGlobalLocationNumber = baseAddressExtension.BillToGlobalLocationNumber
                        targetAddressExtension.BillToState = baseAddressExtension.BillToState
                        targetAddressExtension.BillToStreet = baseAddressExtension.BillToStreet
                        targetAddressExtension.BillToStreetNo = baseAddressExtension.BillToStreetNo
                        targetAddressExtension.BillToZipCode = baseAddressExtension.BillToZipCode
                    Else  ' SINON, l'adresse est saisie en mono-ligne ("Shipto" standard).
                        ptargetDoc.Address = pBaseDoc.Address
                    End If
                End If

                ' Update is called only when at least one address differed. The result is -1
                ' if Update returns non-zero, and 0 otherwise, including when nothing needed
                ' changing.
                If doUpdate Then
                    If ptargetDoc.Update <> 0 Then
                        Return (-1)
                    End If
                End If

                Return (0)
            End Function

            Private Enum enumAddOrUpdateMethode
                Add = 0
                Update = 1
            End Enum 'enumAddOrUpdateMethode


        End Class 'Documents

        ''' <summary>
        ''' Enveloppe vous permettant de Disposer de l'ensemble des objets SAP qui seront retournés par la méthode GetBusinessObject (GBO).
        ''' Vous devez créer une instance de cet objet au même niveau ou à un niveau supérieur à tous les objets utilisés (Documents, Items, ...), afin que ces objets puissent être libérés.
        ''' <example>Instanciez votre ClassSBOCommon avec "Using SBOComm=New ClassSBOCommon(...)
        ''' Si vous créez vos objets SAP avec "Sbocomp.getbusinessobject" ou "SBOtools.SGBO", vous devez utiliser uniquement SBOComm.GBO par la suite.  </example>
        ''' </summary>
        ''' <remarks>Classe NON THREAD-SAFE</remarks>
        Public Class BusinessObjectManager
            Implements IDisposable



            ''' <summary>
            ''' Guards against releasing the collected objects twice when Dispose is called more
            ''' than once.
            ''' </summary>
            Dim disposedValue As Boolean = False        ' Pour détecter les appels redondants.

            ''' <summary>
            ''' Holds every object returned by GetBusinessObject until Dispose. These objects
            ''' must not be used after Dispose.
            ''' </summary>
            Private ColObject As New Collection

            Private Sbocomp As SAPbobsCOM.Company

            ''     IMPLEMENTATION DE IDisposable
            ' Cette code est ajouté par Visual Basic pour implémenter de manière correct le modèle Disposable.
            Protected Overridable Sub Dispose(ByVal disposing As Boolean)

                If Not Me.disposedValue Then

                    ' Libérez maintenant d'autres états (objets infogérables).
                    For Each comptaObject In ColObject
                        ' A failed release is ignored so that the remaining objects are still
                        ' released.
                        Try
                            ObsaTix.Objets.ReleaseComObject(comptaObject)
                        Catch ex As Exception

                        End Try
                    Next
                End If
                Me.disposedValue = True
            End Sub

            ' Ce code est ajouté par Visual Basic pour implémenter de manière correct le modèle Disposable.
            Public Sub Dispose() Implements IDisposable.Dispose
                ' Ne modifiez pas ce code. Placez votre code de nettoyage dans Dispose(ByVal disposing As Boolean).
                Dispose(True)
                GC.SuppressFinalize(Me)
            End Sub

            ''' <summary>
            ''' Cette méthode remplace la méthode SAP SBOCOMP.GetBusinessObject et est destinée à être utilisé à la place de cette méthode (il est déconseillé de mixer les deux méthodes, si jamais vous aviez le gouvoût du risque, il vous faut parouirer la totalité de votre classe).
            ''' Fonctionnement identique à la méthode SAP SBOCOMP.GetBusinessObject (pour une seule instance à créer), sauf qu'il n'est pas nécessaire de libérer l'objet créé avec : système.runtime.interopservices.marshal.releasecomobject(votreobjet) (pour les instances multiples).
            ''' Il sera suffisant que SBOTools, ClassSBOCommon ou tout objet d'un niveau supérieur utilisés dans votre application, doit être libéré une fois toutes vos opérations faites (il faut instancier la classe ClassSBOCommon avec "using SBOComm=New ClassSBOCommon()" à un niveau supérieur à tous les autres objets.
            ''' <example>Instanciez votre ClassSBOCommon avec "Using SBOComm=New ClassSBOCommon(...)
            ''' Si vous créez vos objets SAP avec "Sbocomp.getbusinessobject" ou "SBOtools.SGBO", vous devez utiliser uniquement SBOComm.GBO par la suite.  </example>
            ''' </summary>
            ''' <param name="Obj">Valeur d'énumération BoObjectTypes définissant l'objet métier à créer.</param>
            ''' <returns>Objet métier créé par la méthode Sbocomp.GetBusinessObject.</returns>
            Public Function GetBusinessObject(Obj As SAPbobsCOM.BoObjectTypes) As Object
                Dim objectBO As Object

                objectBO = Sbocomp.GetBusinessObject(Obj)

                ' Registered here so that Dispose releases it. Objects built directly through
                ' Company.GetBusinessObject are not tracked.
                ColObject.Add(objectBO)

                Return objectBO
            End Function 'GetBusinessObject(obj as SAPbobsCOM.BoObjectTypes) as object

            ''' <summary>
            ''' Constructeur
            ''' </summary>
            ''' <param name="pSbocomp">Objet DI SBOCOMP de connaissance de la société. En général, utilisez SBOCOMMON.SBOCOMP ou SBOTOOLS.SBOCOMP.</param>
            Public Sub New(Optional ByRef pSbocomp As SAPbobsCOM.Company = Nothing)

                ' Without an argument, the shared SBOTools.SBOcomp connection is used.
                If pSbocomp Is Nothing Then
                    Sbocomp = SBOTools.SBOcomp
                Else
                    Sbocomp = pSbocomp
                End If


            End Sub


        End Class 'BusinessObjectManager

        Partial Public Class UserMetaDataDefinitionsManager

            Public ds As DataSet

            Public ColTablesToCreate As New Collection
            Public ColFieldsToCreate As New Collection
            Public ColIndexsToCreate As New Collection

            Public Sub AddDef_UserTableMD(ByRef SBOudt As SAPbobsCOM.UserTablesMD)

                Dim mytb As DataTable
                Dim myr As DataRow

                ' The table must already exist in ds. It is created by Init_ds from the
                ' constructor.
                mytb = ds.Tables("OUTB")
                myr = mytb.NewRow

                With SBOudt
                    myr.Item("TableName") = .TableName
                    myr.Item("Descr") = .TableDescription
                    ' TableType is stored as its integer enum value.
                    myr.Item("ObjectType") = CInt(SBOudt.TableType)
                    ' Reading Archivable may throw. In that case the table is recorded as not
                    ' archivable.
                    Try
                        myr.Item("Archivable") = IIf(.Archivable = BoYesNoEnum.tYES, "Y", "N")
                    Catch ex As Exception
                        myr.Item("Archivable") = "N"

                    End Try
                End With

                mytb.Rows.Add(myr)
            End Sub
            Public Sub AddDef_UserFieldMD(ByRef SBOudf As SAPbobsCOM.UserFieldsMD)
                Dim mytb_CUFD As DataTable
                Dim mytb_UFD1 As DataTable
                Dim myr As DataRow


                Dim loopInc As Integer
                Dim myrUFV As DataRow

                mytb_CUFD = ds.Tables("CUFD")
                mytb_UFD1 = ds.Tables("UFD1")
                myr = mytb_CUFD.NewRow

                With SBOudf
                    myr.Item("TableID") = .TableName
                    ' FieldID is the CUFD row count before this row is added, so IDs run 0, 1,
                    ' 2… across every table added to this dataset, not per table.
                    myr.Item("FieldID") = mytb_CUFD.Rows.Count
                    myr.Item("AliasID") = .Name
                    myr.Item("Descr") = .Description
                    ' A field type not listed here leaves TypeID unset in the row, and
                    ' likewise for EditType below.
                    Select Case .Type
                        Case BoFieldTypes.db_Alpha
                            myr.Item("TypeID") = "A"
                        Case BoFieldTypes.db_Date
                            myr.Item("TypeID") = "D"
                        Case BoFieldTypes.db_Float
                            myr.Item("TypeID") = "B"
                        Case BoFieldTypes.db_Memo
                            myr.Item("TypeID") = "M"
                        Case BoFieldTypes.db_Numeric
                            myr.Item("TypeID") = "N"
                    End Select
                    Select Case .SubType
                        Case BoFldSubTypes.st_None
                            myr.Item("EditType") = ""
                        Case BoFldSubTypes.st_Address
                            myr.Item("EditType") = "?"
                        Case BoFldSubTypes.st_Quantity
                            myr.Item("EditType") = "Q"
                        Case BoFldSubTypes.st_Percentage
                            myr.Item("EditType") = "%"
                        Case BoFldSubTypes.st_Image
                            myr.Item("EditType") = "I"
                        Case BoFldSubTypes.st_Link
                            myr.Item("EditType") = "B"
                        Case BoFldSubTypes.st_Measurement
                            myr.Item("EditType") = "M"
                        Case BoFldSubTypes.st_Phone
                            myr.Item("EditType") = "#"
                        Case BoFldSubTypes.st_Price
                            myr.Item("EditType") = "P"
                        Case BoFldSubTypes.st_Time
                            myr.Item("EditType") = "T"
                        Case BoFldSubTypes.st_Rate
                            myr.Item("EditType") = "R"
                        Case BoFldSubTypes.st_Sum
                            myr.Item("EditType") = "S"
                    End Select
                    myr.Item("SizeID") = .Size
                    myr.Item("EditSize") = .EditSize
                    myr.Item("Dflt") = .DefaultValue
                    myr.Item("NotNull") = IIf(.Mandatory = BoYesNoEnum.tYES, "Y", "N")
                    myr.Item("RTable") = .LinkedTable
                End With


                mytb_CUFD.Rows.Add(myr)

                With SBOudf.ValidValues
                    For loopInc = 0 To .Count - 1
                        .SetCurrentLine(loopInc)
                        ' Empty valid values are skipped, but IndexID keeps the loop position.
                        ' Indexes can therefore have gaps, for example 0 and 2 when entry 1 is
                        ' empty.
                        If .Value <> "" Then
                            myrUFV = mytb_UFD1.NewRow

                            ' Valid values point back to their field through the parent row's
                            ' TableID and FieldID.
                            myrUFV.Item("TableID") = myr.Item("TableID")
                            myrUFV.Item("FieldID") = myr.Item("FieldID")

                            myrUFV.Item("IndexID") = loopInc
                            myrUFV.Item("FldValue") = .Value
                            myrUFV.Item("Descr") = .Description

                            mytb_UFD1.Rows.Add(myrUFV)
                        End If
                    Next
                End With


            End Sub

            Public Sub AddDef_UserKeysMD(ByRef SBOudk As SAPbobsCOM.UserKeysMD)
                Dim mytb_OUKD As DataTable
                Dim mytb_UKD1 As DataTable
                Dim myr As DataRow

                Dim loopInc As Integer
                Dim myrUFV As DataRow

                mytb_OUKD = ds.Tables("OUKD")
                mytb_UKD1 = ds.Tables("UKD1")
                myr = mytb_OUKD.NewRow

                With SBOudk
                    ' KeyId is the OUKD row count before adding, so keys are numbered 0, 1, 2…
                    ' in insertion order across the dataset.
                    myr.Item("KeyId") = mytb_OUKD.Rows.Count
                    myr.Item("TableName") = .TableName
                    myr.Item("KeyName") = .KeyName
                    myr.Item("UniqueKey") = IIf(.Unique = BoYesNoEnum.tYES, "Y", "N")
                End With
                mytb_OUKD.Rows.Add(myr)

                With SBOudk.Elements
                    For loopInc = 0 To .Count - 1
                        .SetCurrentLine(loopInc)
                        myrUFV = mytb_UKD1.NewRow

                        myrUFV.Item("TableName") = SBOudk.TableName
                        myrUFV.Item("KeyId") = myr.Item("KeyId")
                        ' SubKeyId is the column's position within the key.
                        myrUFV.Item("SubKeyId") = loopInc
                        myrUFV.Item("ColAlias") = .ColumnAlias
                        mytb_UKD1.Rows.Add(myrUFV)
                    Next
                End With
            End Sub


            Public Sub New()
                Init_ds()
            End Sub
            Private Sub Init_ds()
                Dim rs As SAPbobsCOM.Recordset = SBOTools.SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)

                Dim tb As DataTable

                ds = New DataSet

                ' WHERE 1=2 returns no rows, only the column layout. Each DataTable starts
                ' empty with the database's column names, which the AddDef_ methods rely on.
                rs.DoQuery("SELECT * FROM OUTB WHERE 1=2")
                tb = SBOTools.RecordsetToDatatable(rs)
                tb.TableName = "OUTB"
                ds.Tables.Add(tb)

                rs.DoQuery("SELECT * FROM CUFD WHERE 1=2")
                tb = SBOTools.RecordsetToDatatable(rs)
                tb.TableName = "CUFD"
                ds.Tables.Add(tb)

                rs.DoQuery("SELECT * FROM UFD1 WHERE 1=2")
                tb = SBOTools.RecordsetToDatatable(rs)
                tb.TableName = "UFD1"
                ds.Tables.Add(tb)

                rs.DoQuery("SELECT * FROM OUKD WHERE 1=2")
                tb = SBOTools.RecordsetToDatatable(rs)
                tb.TableName = "OUKD"
                ds.Tables.Add(tb)

                rs.DoQuery("SELECT * FROM UKD1 WHERE 1=2")
                tb = SBOTools.RecordsetToDatatable(rs)
                tb.TableName = "UKD1"
                ds.Tables.Add(tb)

                ' The recordset is released explicitly because it is not obtained through
                ' BusinessObjectManager.
                ObsaTix.Objets.ReleaseComObject(rs)
            End Sub


        End Class


    End Class

End Class
