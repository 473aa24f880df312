Imports System.Xml

''' <summary>Layer 1: SIMData.xml helpers, Config and objLog.</summary>
Public Class LeafTests

    <Fact>
    Public Sub DeviceListNamesAndCapabilityComeFromSIMData()
        ' GetSupportedDevicesByTable gives one row per device entry in the shipped SIMData.xml, so
        ' adding or removing an entry there changes this pinned count of 17.
        Dim table = Device.GetSupportedDevicesByTable()
        Assert.Equal(17, table.Rows.Count)
        Assert.Equal("Verifone Mx830", Device.GetDeviceDisplayName(Charge.DeviceType.ppdVerifone_Mx830))
        ' The capability comes back as the device's entry in text form, so a substring check on
        ' its value attribute is enough to prove the right entry was found.
        Assert.Contains("value=""ppdVerifone_Vx700""", Device.GetDeviceCapability(Charge.DeviceType.ppdVerifone_Vx700))
        ' ppdNONE has no entry in the file, so it is neither named nor listed.
        Assert.Null(Device.GetDeviceDisplayName(Charge.DeviceType.ppdNONE))
        Assert.Null(Device.GetDeviceCapability(Charge.DeviceType.ppdNONE))
    End Sub

    <Fact>
    Public Sub EngineCapabilityAndSTSData()
        Assert.Contains("RiTA_PAYware", BELTERIX.Utils.PaywareSTSHelper.GetEngineCapability(Charge.PaymentSoftware.RiTA_PAYware))
        ' GetSTSData returns an object whose Name is PaywareSTS, and the engine capability text
        ' contains the engine's own name.
        Assert.Equal("PaywareSTS", BELTERIX.Utils.PaywareSTSHelper.GetSTSData().Name)
    End Sub

    <Fact>
    Public Sub ConfigChecksReadTheDataFile()
        ' The shipped file holds neither VFBrands nor NCR, so both switches stay off.
        Assert.False(BELTERIX.Configuration.Config.isVFBrands())
        Assert.False(BELTERIX.Configuration.Config.isNCR())
        Assert.Equal("", BELTERIX.Configuration.Config.NCRMSRName())
        ' The first number falls in a range the data file lists as unmasked and the second does
        ' not.
        Assert.True(BELTERIX.Configuration.Config.UnmaskedBinRange("6035710000001234"))
        Assert.False(BELTERIX.Configuration.Config.UnmaskedBinRange("4111111111111111"))
    End Sub

    <Fact>
    Public Sub LogWritesAndRotatesPastMaxLogSize()
        ' The log sits in the host program's base directory (here the test runner's).
        Dim dir = AppDomain.CurrentDomain.BaseDirectory
        Dim logFile = Path.Combine(dir, "SIMEvent.log")
        ' Every earlier log and rotated copy matching SIMEvent.log* is deleted first, so the
        ' single-copy assertion below counts only this test's rotation.
        For Each f In Directory.GetFiles(dir, "SIMEvent.log*") : File.Delete(f) : Next
        objLog.LoggingLevel = 1
        objLog.MaxLogSize = 3
        objLog.LogText("LeafTests", objLog.ERRLOG, objLog.ERRLOG, "first entry")
        objLog.LogText("LeafTests", objLog.DEBUG, objLog.DEBUG, "filtered out at level 1")
        Dim text = File.ReadAllText(logFile)
        ' A written entry holds the level word, a tab, then the source name passed as the first
        ' argument.
        Assert.Contains("Error" & vbTab & "LeafTests", text)
        Assert.DoesNotContain("filtered out", text)
        ' MaxLogSize 0 means any non-empty file is past the limit: it is copied aside and restarted.
        objLog.MaxLogSize = 0
        objLog.LogText("LeafTests", objLog.ERRLOG, objLog.ERRLOG, "after rotation")
        ' The shared static settings are put back to 3 and 3 before any assertion, so a failing
        ' assertion cannot leave other tests logging at level 1 or rotating on every write.
        objLog.MaxLogSize = 3
        objLog.LoggingLevel = 3
        Assert.Single(Directory.GetFiles(dir, "SIMEvent.log.2*"))
        Assert.DoesNotContain("first entry", File.ReadAllText(logFile))
    End Sub

    <Fact>
    Public Sub MaskRequestMasksFieldsWithNoClosingTag()
        ' With no closing tag the value runs to the end of the text: the whole six-character key
        ' becomes six asterisks, while the 16-digit account keeps its first six and last four
        ' digits, with the six between masked.
        Assert.Equal("<TRANSACTION><MERCHANTKEY>******", objLog.MaskRequest("<TRANSACTION><MERCHANTKEY>ABCDEF"))
        Assert.Equal("<TRANSACTION><ACCT_NUM>411111******1111", objLog.MaskRequest("<TRANSACTION><ACCT_NUM>4111111111111111"))
    End Sub

    <Fact>
    Public Sub RegExpTestAppliesItsOptions()
        Dim re As New RegExp
        Assert.True(re.Test("SALE", "sale"))
        ' By default matching ignores case; a False third argument makes it case-sensitive, so
        ' SALE no longer matches sale.
        Assert.False(re.Test("SALE", "sale", False))
        Assert.True(re.Test("SALE" & vbLf & "VOID", "^VOID$"))
        ' By default ^ and $ match at each line, so VOID on the second line matches; a False fifth
        ' argument turns that off.
        Assert.False(re.Test("SALE" & vbLf & "VOID", "^VOID$", True, True, False))
    End Sub
End Class

Public Class SIMDataMissingTests
    <Fact>
    Public Sub MissingDataFileGivesEmptyAnswers()
        ' The data file is looked for beside the library's assembly, and moving it aside there
        ' makes it absent; the Finally moves it back so later tests still read it.
        Dim dataFile = Path.Combine(Path.GetDirectoryName(GetType(Charge).Assembly.Location), "SIMData.xml")
        File.Move(dataFile, dataFile & ".away")
        Try
            ' Without the file each helper gives an empty table, Nothing or False instead of
            ' throwing.
            Assert.Equal(0, Device.GetSupportedDevicesByTable().Rows.Count)
            Assert.Null(Device.GetDeviceCapability(Charge.DeviceType.ppdVerifone_Mx830))
            Assert.Null(BELTERIX.Utils.PaywareSTSHelper.GetSTSData())
            Assert.Null(BELTERIX.Utils.PaywareSTSHelper.GetEngineCapability(Charge.PaymentSoftware.PCCharge))
            Assert.False(BELTERIX.Configuration.Config.isNCR())
        Finally
            File.Move(dataFile & ".away", dataFile)
        End Try
    End Sub
End Class
