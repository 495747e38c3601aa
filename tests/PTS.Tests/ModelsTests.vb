''' <summary>
''' The settings and rules of 002_PTSModels as the program reads them from the database.
''' </summary>
<Collection("Database")>
Public Class ModelsTests

    <Fact>
    Public Sub ComputedSettingsFollowTheData()
        Using db As New ApplicationDbContext
            Assert.Equal("True", db.GetAppSetting("COLLECTION"))
            Assert.Equal("True", db.GetAppSetting("DELIVERY"))
            Assert.Equal("False", db.GetAppSetting("BAGS"))
            Assert.Equal("False", db.GetAppSetting("RESPHARM"))
            Assert.Equal("P", db.GetAppSetting("SECMODE"))
            Assert.Null(db.GetAppSetting("NOSUCHKEY"))
        End Using
    End Sub

    <Fact>
    Public Sub LicenceChecksRefuseWithoutAKey()
        Using db As New ApplicationDbContext
            Assert.Equal("False", db.GetAppSetting("CDLICKEY"))
        End Using
        Assert.False(PTSHelpers.HasValidCDRegisterLicence("12345"))
        Assert.ThrowsAny(Of Exception)(Function() PTSHelpers.MaxDispensaries())
    End Sub

End Class
