Imports Microsoft.Win32

Public Class StartTests
    <Fact>
    Public Sub SavedSettingComesBackAndTrialLimitsApply()
        ' The settings are seeded before OpenForm so the form loads them at startup.
        Using key = Registry.CurrentUser.CreateSubKey(SettingsKey)
            key.SetValue("BatchSize", "37")
            key.SetValue("LoginType", "weldaVo")
        End Using
        Try
            Dim form = OpenForm()
            Assert.Equal("37", Control(form, "txtBatchSize").Text)
            Assert.True(Control(form, "rbweldaVo").Checked)
            Assert.True(Control(form, "txtweldaVoPassword").Enabled)
            ' With no licence, export is flagged unlicensed and both export and import are capped
            ' at 10 documents.
            Assert.False(Field(form, "bolLicensedExport"))
            Assert.Equal(10, Field(form, "doclimitexport"))
            Assert.Equal(10, Field(form, "doclimitimport"))
            form.Close()
        Finally
            Using key = Registry.CurrentUser.CreateSubKey(SettingsKey)
                ' Passing False lets the delete skip a value that is already missing, so the
                ' cleanup never throws.
                key.DeleteValue("BatchSize", False)
                key.DeleteValue("LoginType", False)
            End Using
        End Try
    End Sub
End Class
