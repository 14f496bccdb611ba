' Valid values and removal of a user field.
Public Class UserFieldTests
    <Fact> Sub UserFields_AddValidValueListThemAndRemoveTheField()
        TestCompany.Connect()
        TestCompany.Exec("CREATE TABLE OCRD (CardCode TEXT)")
        Dim f As SAPbobsCOM.UserFieldsMD = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        ' The field is created with a single valid value, C.
        f.TableName = "OCRD" : f.Name = "Kind" : f.Size = 1 : f.ValidValues.Value = "C" : f.ValidValues.Description = "Client"
        Assert.Equal(0, f.Add)
        ' MsgBoxAnswer closes any box that the call shows.
        Using New MsgBoxAnswer
            Assert.True(SBOTools.DI.UserFields.AddValidValue("OCRD", "Kind", "P", "Prospect"))
        End Using
        ' A value that is already present is refused with False, whatever its description.
        Assert.False(SBOTools.DI.UserFields.AddValidValue("OCRD", "Kind", "C", "Autre"))
        ' The result maps each value to its description. An unknown field gives an empty map.
        Dim v = SBOTools.DI.UserFields.GetValidValues("OCRD", "Kind")
        Assert.Equal(2, v.Count)
        Assert.Equal("Prospect", v("P"))
        Assert.Equal(0, SBOTools.DI.UserFields.GetValidValues("OCRD", "Other").Count)
        ' After removal the field no longer exists, and both removing it again and adding a value
        ' to it throw.
        SBOTools.DI.UserFields.Remove("OCRD", "Kind")
        Assert.False(SBOTools.UDFExists("OCRD", "Kind"))
        Assert.ThrowsAny(Of Exception)(Sub() SBOTools.DI.UserFields.Remove("OCRD", "Kind"))
        Assert.ThrowsAny(Of Exception)(Sub() SBOTools.DI.UserFields.AddValidValue("OCRD", "Kind", "X", "X"))
    End Sub

    <Fact> Sub GetValidValues_AFieldWithoutValuesListsNone()
        TestCompany.Connect()
        TestCompany.Exec("CREATE TABLE OCRD (CardCode TEXT)")
        Dim f As SAPbobsCOM.UserFieldsMD = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        f.TableName = "OCRD" : f.Name = "Note" : f.Size = 10
        Assert.Equal(0, f.Add)
        Assert.Equal(0, SBOTools.DI.UserFields.GetValidValues("OCRD", "Note").Count)
    End Sub

    ''' <summary>Closes the message boxes shown on this thread, as the user's OK.</summary>
    Friend Class MsgBoxAnswer
        Implements IDisposable
        ''' <summary>
        ''' A WinForms timer ticks on this thread's message loop every 100 ms, starting at creation
        ''' because Enabled is set here.
        ''' </summary>
        Private ReadOnly T As New Windows.Forms.Timer With {.Interval = 100, .Enabled = True}
        Public Shown As Integer
        Sub New()
            ' Each tick closes every open form, not only message boxes, and counts each one in
            ' Shown.
            AddHandler T.Tick, Sub()
                                   For Each f In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToList
                                       Shown += 1 : f.Close()
                                   Next
                               End Sub
        End Sub
        ''' <summary>
        ''' Disposing the timer stops the ticks when the Using block ends.
        ''' </summary>
        Sub Dispose() Implements IDisposable.Dispose
            T.Dispose()
        End Sub
    End Class
End Class
