' The Objets rules that the parts' SQL, values and settings rest on.
Public Class ObjetsTests

    <Fact> Sub SqlValues_AreQuotedAndFormattedForSql()
        ' The value is trimmed first, then its apostrophe is doubled: " l'été " gives "l''été".
        Assert.Equal("l''été", Objets.StrClean(" l'été "))
        Assert.Equal("", Objets.StrClean(DBNull.Value))
        ' xVal turns the comma into a point, giving 12.5, which is then written with the invariant
        ' culture as "12.5".
        Assert.Equal("12.5", Objets.ValClean("12,5"))
        Assert.Equal("NULL", Objets.ValClean("", True))
        ' Spaces are removed before parsing, so "1 234,5" becomes "1234.5".
        Assert.Equal(1234.5, Objets.xVal("1 234,5"))
        Assert.Equal("20261216", Objets.Date2SQL(#12/16/2026#))
        Assert.Equal(#12/16/2026 08:05:00#, Objets.Str2DateFr(Objets.Date2StrFr(#12/16/2026 08:05:00#)))
        ' The quoted part keeps its semicolon and loses its quotes, and the trailing separator
        ' adds a final empty field.
        Assert.Equal({"a;b", "c", ""}, Objets.StrSplitWithDblQuote("""a;b"";c;", ";"))
    End Sub

    <Fact> Sub StrDecrypt_GivesBackWhatStrCryptHidOnlyWithTheSameKey()
        Dim c As String = Objets.StrCrypt("mot de passe", "clé")
        Assert.NotEqual("mot de passe", c)
        Assert.Equal("mot de passe", Objets.StrDecrypt(c, "clé"))
        ' With a wrong key and pRaiseError False, the failure gives "" instead of an exception.
        Assert.Equal("", Objets.StrDecrypt(c, "autre", False))
        Assert.ThrowsAny(Of Exception)(Function() Objets.StrDecrypt(c, "autre"))
    End Sub

    <Fact> Sub Settings_ReadBackWhatWasSavedElseTheDefault()
        ' A Guid in the application name keeps each run's registry keys apart.
        Dim App As String = "ObsaTixTests" & Guid.NewGuid.ToString("N")
        Objets.GlobalSaveSetting(App, "S", "K", "global")
        Objets.LocalSaveSetting(App, "S", "K", "local")
        Assert.Equal("global", Objets.GlobalGetSetting(App, "S", "K", "d"))
        Assert.Equal("local", Objets.LocalGetSetting(App, "S", "K", "d"))
        ' A key that was never saved gives back the default "d".
        Assert.Equal("d", Objets.LocalGetSetting(App, "S", "Other", "d"))
    End Sub

End Class
