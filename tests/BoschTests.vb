''' <summary>
''' The Bosch database: the card conversion, the two syncs and the card list used for events.
''' </summary>
<Collection("Program")>
Public Class BoschTests
    ''' <summary>
    ''' The expected codes match plain arithmetic on the hex input: 0x0235A7E1 shifted right one bit
    ''' and kept to its low 24 bits is 0x1AD3F0, or 1758192, and 0x0B1E240F15 shifted right one bit
    ''' is 23875159946. A 14-digit code and a non-hex string both give an empty string.
    ''' </summary>
    <Fact>
    Public Sub CardCodeIsReadAsWiegand26Or37()
        Dim convert As New C_ConvetHEXto26_37
        Assert.Equal("1758192", convert.Convert_26_37("0235A7E1"))
        Assert.Equal("23875159946", convert.Convert_26_37("0B1E240F15"))
        Assert.Equal("", convert.Convert_26_37("01020304050607"))
        Assert.Equal("", convert.Convert_26_37("XYZ"))
    End Sub

    ''' <summary>
    ''' Starts the program anew with the Bosch database on, as frmConfig would set it.
    ''' </summary>
    Shared Function StartWithBosch() As Mainserver
        ' Program.Start reads the registry through LoadRegisty, so the flag must be written before
        ' the running window closes and Program.Form starts a new one. The Finally resets it, so
        ' windows started by later tests run without the Bosch database.
        Microsoft.Win32.Registry.CurrentUser.CreateSubKey(RegistryKey).SetValue("ckDB_Bosch", "True")
        Try
            Dim running = Program.Form
            Program.UI(Sub() running.Close())
            Return Program.Form
        Finally
            Microsoft.Win32.Registry.CurrentUser.CreateSubKey(RegistryKey).SetValue("ckDB_Bosch", "False")
        End Try
    End Function

    <Fact>
    Public Sub SyncAddsMissingPersonsOnceAndTheirCardsAreKnownAtTheNextStart()
        Dim form = StartWithBosch()
        Assert.True(form.btnSync.Visible)
        ' PersonID 57 is the only existing ID, so the assertions below expect the added persons to
        ' take 58 and 59, and B002 to stay the only row for its code.
        Program.Sql("delete from ZFP_Person; insert into ZFP_Person(PersonID,PersonCode,FnameT) values(57,'B002','Suda')")
        ' B001 has a second card: the person is still added once.
        Program.Sql("insert into bsuser.CARDS values('B001','1004',0x0235A7E2)")
        Try
            ' The second click must add nothing, so the count stays 3 both times.
            For i = 1 To 2
                Program.UI(Sub() form.btnSync.PerformClick())
                Assert.Equal(3, CInt(Program.Sql("select count(*) from ZFP_Person")))
            Next
        Finally
            Program.Sql("delete from bsuser.CARDS where CARDNO='1004'")
        End Try
        Assert.Equal("B001", Program.Sql("select PersonCode from ZFP_Person where PersonID=58 and PersonCardID='1001' and LnameT='Dee' and CODEDATA='1758192'"))
        Assert.Equal("B003", Program.Sql("select PersonCode from ZFP_Person where PersonID=59"))

        ' A fresh start is needed for the card added by the sync to be matched when the terminal
        ' posts 1758192, the same code the conversion test derives from 0235A7E1.
        form = StartWithBosch()
        Program.Sql("delete from ZFP_TimeRecord where PersonCode='B001'")
        Assert.StartsWith("HTTP/1.1 200 OK", New Stubs.TerminalDevice("WEB", "SNWEB0001").PostEvent("127.0.0.1", CInt(xPort), "", "", New DateTime(2026, 6, 1, 8, 0, 0), "1758192"))
        Assert.Equal(1, CInt(Program.Sql("select count(*) from ZFP_TimeRecord where PersonCode='B001'")))
    End Sub

    <Fact>
    Public Sub SyncDataTakesActivePersonsByCardNumber()
        Dim form = StartWithBosch()
        Program.Sql("delete from ZFP_Person")
        ' Called twice and off the UI thread. The second call must leave the two rows as they are.
        form.SyncData()
        form.SyncData()
        Assert.Equal(2, CInt(Program.Sql("select count(*) from ZFP_Person")))
        Assert.Equal("B002", Program.Sql("select PersonCode from ZFP_Person where PersonID=1002"))
    End Sub
End Class
