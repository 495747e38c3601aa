''' <summary>
''' The settings and rules of PTSModels as the program reads them from the database.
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

    ''' <summary>
    ''' After Saturday's closing, the dispensary's next closing and a target's start are Sunday's own hours.
    ''' </summary>
    <Fact>
    Public Sub AfterClosingTheNextDaysOwnHoursApply()
        Dim saturdayEvening = New Date(2026, 12, 19, 18, 0, 0), sunday = saturdayEvening.Date.AddDays(1)
        Dim dispensary As New Dispensary With {.SundayOpeningTime = New TimeSpan(8, 0, 0), .SundayClosingTime = New TimeSpan(16, 0, 0), .MondayClosingTime = New TimeSpan(20, 0, 0)}
        Assert.Equal(sunday.AddHours(16), dispensary.NextClosingTime(saturdayEvening))
        Assert.Equal(sunday.AddHours(9), PTSHelpers.CalcTargetDateTime(saturdayEvening, New PrescriptionType With {.TargetCompletionMins = 60}, dispensary))
    End Sub

End Class
