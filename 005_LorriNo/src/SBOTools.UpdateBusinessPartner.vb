' Copies one SAP Business One business partner onto another through the DI API, saving the target
' in stages rather than in one update. The card type is copied and saved first. Then each
' sub-object collection is copied by reflection, followed by an Update and a reload. Bank accounts
' come next, and the remaining header members are copied last. Failures are reported through the
' shared LastErrorNum and LastErrorString rather than thrown, so callers must check LastErrorNum
' after the call.
Imports System.Data.SqlClient
Imports ObsaTix.Utils
Imports System.IO
Imports System.Data.Odbc


Partial Public Class SBOTools



    Public Shared Sub UpdateBusinessPartner_Sequential(ByRef pBP1 As SAPbobsCOM.BusinessPartners, ByRef pBP2 As SAPbobsCOM.BusinessPartners, Optional ByRef exclusions As ArrayList = Nothing, Optional ByRef ofileLog As StreamWriter = Nothing _
    , Optional linkedObjectListSource As Hashtable = Nothing, Optional linkedObjectListDest As Hashtable = Nothing)

        Try

            Dim oSource As Object
            Dim oDest As Object
            Dim bpType As Type
            Dim parentclasstype As String
            Dim pBP2CardCode As String

            parentclasstype = "BusinessPartners"

            ' The key is kept because every Update is followed by GetByKey, which reloads pBP2
            ' from the database before the next stage.
            pBP2CardCode = pBP2.CardCode

            Dim exclusionsTemp As New ArrayList
            ' Working copy of the caller's list. Names of processed sub-objects are added here so
            ' the final header pass skips them, and the caller's list is left unchanged.
            If Not exclusions Is Nothing Then exclusionsTemp = New ArrayList(exclusions)

            'Cas à traiter à part
            If pBP1.CardType <> pBP2.CardType Then
                ' A type change is saved on its own, before any other field is touched. Each later
                ' stage then starts from a partner that already has the new type.
                pBP2.CardType = pBP1.CardType
                If pBP2.Update() <> 0 Then
                    LastErrorNum = -1
                    LastErrorString = "Echec de la mise à jour du type du partenaire"
                    Exit Sub
                Else
                    If Not pBP2.GetByKey(pBP2CardCode) Then
                        LastErrorNum = -1
                        LastErrorString = "Echec de la recherche du partenaire " & pBP2CardCode
                        Exit Sub
                    End If
                End If
            End If

            ' The type is resolved by name from the interop assembly, with errors off and case
            ' ignored. If it cannot be found, bpType is Nothing, the next line throws, and the
            ' outer Catch records the error.
            bpType = Type.[GetType]("SAPbobsCOM." & parentclasstype & ",Interop.SAPbobsCOM", False, True)

            Dim props As System.Reflection.PropertyInfo

            'Mise à jour des sous-objets
            For Each props In bpType.GetInterface("I" & parentclasstype).GetProperties
                ' This keeps only SAPbobsCOM object properties. For example, a property typed
                ' SAPbobsCOM.ContactEmployees passes, while SAPbobsCOM.BoYesNoEnum is dropped by
                ' the Bo prefix. The caller's exclusions are checked here, not exclusionsTemp.
                If props.PropertyType.ToString.StartsWith("SAPbobsCOM") AndAlso Not props.PropertyType.ToString.StartsWith("SAPbobsCOM.Bo") AndAlso Not props.PropertyType.ToString.EndsWith("Enum") AndAlso ((exclusions Is Nothing OrElse Not exclusions.Contains(props.Name)) _
                And props.Name <> "Browser" And props.Name <> "BPBankAccounts" And props.Name <> "UserFields") Then
                    ' This is reset for each sub-object. A failed copy or an exception inside the
                    ' Try sets it, and the copy then ends before this sub-object is saved.
                    LastErrorNum = 0
                    Try


                        ' The name is added before the copy, so even a failed sub-object is
                        ' excluded from the final header pass.
                        exclusionsTemp.Add(props.Name)


                        ' Both sub-objects are read through the interface property, so source and
                        ' destination are the same collection type.
                        oSource = bpType.GetInterface("I" & parentclasstype).GetProperty(props.Name).GetValue(pBP1, Nothing)
                        oDest = bpType.GetInterface("I" & parentclasstype).GetProperty(props.Name).GetValue(pBP2, Nothing)

                        ' The type name is passed without the namespace. For example,
                        ' SAPbobsCOM.ContactEmployees becomes ContactEmployees. The original
                        ' exclusions are used, not exclusionsTemp.
                        UpdateSboObjectFromAnother(oSource, oDest, props.PropertyType.ToString.Substring("SAPbobsCOM.".Length), exclusions, ofileLog, False, linkedObjectListSource, linkedObjectListDest)

                        Select Case props.Name

                            Case "ContactEmployees"


                                ' The header's default contact is copied with the collection, so
                                ' it is saved in the same Update.
                                pBP2.ContactPerson = pBP1.ContactPerson

                                pBP1.ContactEmployees.SetCurrentLine(0)


                                'Selon la version les contacts à 1 ligne sont pris en compte, sous la 8.8 il faut les ignorer dans la suppression
                                If (pBP1.ContactEmployees.Count < pBP2.ContactEmployees.Count Or pBP1.ContactEmployees.Name = "") And SBOcomp.Version > 800200 Then

                                    Dim contactIndex As Integer = pBP1.ContactEmployees.Count - 1
                                    ' contactIndex stays fixed, so the last destination line is
                                    ' deleted until the two counts match. For example, with 2
                                    ' source and 4 destination contacts, contactIndex is 1 and two
                                    ' lines are removed.
                                    While contactIndex <> pBP2.ContactEmployees.Count - 1

                                        pBP2.ContactEmployees.SetCurrentLine(pBP2.ContactEmployees.Count - 1)
                                        pBP2.ContactEmployees.Delete()

                                    End While

                                    'Selon la version les contacts à 1 ligne sont pris en compte, sous la 8.8 il faut les ignorer dans la suppression
                                    pBP1.ContactEmployees.SetCurrentLine(0)
                                    ' An empty name on the first source line is treated as having
                                    ' no contacts, so the first destination line is removed too.
                                    If pBP1.ContactEmployees.Name = "" Then
                                        pBP2.ContactEmployees.SetCurrentLine(0)
                                        pBP2.ContactEmployees.Delete()
                                    End If


                                End If

                            Case "Addresses"

                                ' The default ship-to and bill-to names are copied with the
                                ' address collection they refer to.
                                pBP2.ShipToDefault = pBP1.ShipToDefault
                                pBP2.BilltoDefault = pBP1.BilltoDefault

                                pBP1.Addresses.SetCurrentLine(0)


                                'Selon la version les contacts à 1 ligne sont pris en compte, sous la 8.8 il faut les ignorer dans la suppression
                                If (pBP1.Addresses.Count < pBP2.Addresses.Count Or pBP1.Addresses.AddressName = "") And SBOcomp.Version > 800200 Then

                                    Dim addressIndex As Integer = pBP1.Addresses.Count - 1
                                    ' This trims addresses the same way as contacts: the last line
                                    ' is deleted until the destination count equals the source
                                    ' count.
                                    While addressIndex <> pBP2.Addresses.Count - 1

                                        pBP2.Addresses.SetCurrentLine(pBP2.Addresses.Count - 1)
                                        pBP2.Addresses.Delete()

                                    End While

                                    'Selon la version les contacts à 1 ligne sont pris en compte, sous la 8.8 il faut les ignorer dans la suppression
                                    pBP1.Addresses.SetCurrentLine(0)
                                    If pBP1.Addresses.AddressName = "" Then
                                        pBP2.Addresses.SetCurrentLine(0)
                                        pBP2.Addresses.Delete()
                                    End If


                                End If

                            Case "BPPaymentMethods"

                                ' The header payment fields are copied together with the
                                ' payment-method collection, so they are saved in the same Update.
                                pBP2.PeymentMethodCode = pBP1.PeymentMethodCode
                                pBP2.PaymentBlock = pBP1.PaymentBlock
                                pBP2.PaymentBlockDescription = pBP1.PaymentBlockDescription


                        End Select


                    Catch e As Exception

                        LastErrorNum = -1
                        LastErrorString = "Une exception s'est produite lors de la copie du sous objet " & props.Name & " : " & e.Message

                    End Try

                    If LastErrorNum = 0 Then

                        ' CleanBP is called on pBP2 before every Update in this method.
                        CleanBP(pBP2)


                        ' Each sub-object is saved and reloaded on its own. The first failure
                        ' stops the whole copy, and earlier stages stay saved.
                        If pBP2.Update() <> 0 Then
                            LastErrorNum = -1
                            LastErrorString = "Echec de la mise à jour du sous objet " & props.PropertyType.ToString.Substring("SAPbobsCOM.".Length)
                            Exit Sub
                        Else
                            If Not pBP2.GetByKey(pBP2CardCode) Then
                                LastErrorNum = -1
                                LastErrorString = "Echec de la recherche du partenaire " & pBP2CardCode
                                Exit Sub
                            End If
                        End If

                    Else
                        ' The error from the Catch above is left in LastErrorNum and
                        ' LastErrorString for the caller.
                        Exit Sub
                    End If

                End If

            Next

            'Traitement des adresses bancaires
            If exclusions Is Nothing OrElse Not exclusions.Contains("BPBankAccounts") Then

                ' This runs once for each source bank account, with an Update and a reload each
                ' time. Unlike the sub-object copies, it passes True to
                ' UpdateSboObjectFromAnother.
                For otIndex As Integer = 1 To pBP1.BPBankAccounts.Count Step 1
                    oSource = pBP1.BPBankAccounts

                    oDest = pBP2.BPBankAccounts


                    UpdateSboObjectFromAnother(oSource, oDest, "BPBankAccounts", exclusions, ofileLog, True, linkedObjectListSource, linkedObjectListDest)


                    'The second address is updated inside the class, but the first not
                    pBP2.DefaultBankCode = pBP2.BPBankAccounts.BankCode
                    ' The header's default bank fields are taken from the destination's current
                    ' bank line after the copy.
                    pBP2.BPBankAccounts.BPCode = pBP2.CardCode
                    pBP2.DefaultBranch = pBP2.BPBankAccounts.Branch
                    pBP2.BankCountry = pBP2.BPBankAccounts.Country
                    pBP2.DefaultAccount = pBP2.BPBankAccounts.AccountNo

                    CleanBP(pBP2)

                    If pBP2.Update() <> 0 Then
                        LastErrorNum = -1
                        LastErrorString = "Echec de la mise à jour du sous objet BPBankAccounts"
                        Exit Sub
                    Else
                        If Not pBP2.GetByKey(pBP2CardCode) Then
                            LastErrorNum = -1
                            LastErrorString = "Echec de la recherche du partenaire " & pBP2CardCode
                            Exit Sub
                        End If
                    End If

                Next


            End If

            ' exclusionsTemp now holds the caller's exclusions, each sub-object handled above, and
            ' BPBankAccounts, so the last pass copies header members only.
            exclusionsTemp.Insert(0, "BPBankAccounts")


            oSource = pBP1
            oDest = pBP2

            UpdateSboObjectFromAnother(oSource, oDest, parentclasstype, exclusionsTemp, ofileLog, False, linkedObjectListSource, linkedObjectListDest)

            ' The objects are assigned back through the ByRef parameters, so the caller keeps
            ' whatever UpdateSboObjectFromAnother left in oDest and oSource.
            pBP2 = oDest
            pBP1 = oSource

            CleanBP(pBP2)


            ' This final save is not followed by GetByKey, so pBP2 keeps its in-memory state.
            If pBP2.Update() <> 0 Then
                LastErrorNum = -1
                LastErrorString = "Echec de la mise à jour des membres de " & pBP2.CardCode
                Exit Sub
            End If

        Catch ex As Exception

            ' Any exception not caught per sub-object, including from the bank-account or header
            ' stages, ends the copy here. Stages that were already saved are kept.
            LastErrorNum = -1
            LastErrorString = "Une exception s'est produite lors de la copie : " & ex.Message

        End Try


    End Sub

End Class
