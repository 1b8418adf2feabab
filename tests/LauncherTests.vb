' The launcher's jobs through the real SytaVan.exe, started as its user starts it (its own HOME and
' settings, MONO_IOMAP=all, the display in DISPLAY with a window manager), then the rules they rest on.
' One class, so that xunit runs them one at a time: they share /tmp's locks and the display.
Public Class LauncherTests
    Implements IDisposable

    ''' <summary>
    ''' SytaVan.exe and its libraries are read from the bin folder two levels above the test's base
    ''' directory; the Busagg stub is looked up beside it, in ../stubs.
    ''' </summary>
    Private ReadOnly strProgramma As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../bin"))
    ''' <summary>
    ''' xunit builds a new instance for each test, so every test gets its own HOME under the temp
    ''' folder, and no settings or logs carry over between tests.
    ''' </summary>
    Private ReadOnly strHome As String = Path.Combine(Path.GetTempPath(), "SytaVanTest" & Guid.NewGuid.ToString("N"))
    Private ReadOnly strDati As String = Directory.CreateDirectory(Path.Combine(strHome, "dati")).FullName
    Private oAvviato As Process

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The launcher is killed first because it may still be using files under HOME when the
        ' folder is deleted.
        Ferma()
        Directory.Delete(strHome, True)
    End Sub

    ' Writes a section of Business's settings where Mono's GetSetting reads it.
    Private Sub Imposta(ByVal strSezione As String, ByVal ParamArray strValori() As String)
        ' Both the app and the section are lowercased, and backslashes become folders, so
        ' "Prova\Busagg" is written to business/prova/busagg/values.xml under HOME.
        Dim strCartella As String = Path.Combine(strHome, ".mono/registry/CurrentUser/software/vb and vba program settings/business", strSezione.ToLower.Replace("\", "/"))
        Dim strXml As String = "<values>"
        ' strValori holds name/value pairs, so an odd count overruns the array. Only the values
        ' are XML-escaped, not the names.
        For i As Integer = 0 To strValori.Length - 1 Step 2
            strXml &= "<value name=""" & strValori(i) & """ type=""string"">" & Security.SecurityElement.Escape(strValori(i + 1)) & "</value>"
        Next
        Directory.CreateDirectory(strCartella)
        ' Each call replaces the whole section, which is why later calls repeat every key they
        ' still need.
        File.WriteAllText(Path.Combine(strCartella, "values.xml"), strXml & "</values>")
    End Sub

    Private Function Avvia(ByVal strParole As String, Optional ByVal strCartella As String = Nothing, Optional ByVal strLang As String = "C") As Process
        ' Only the program path is quoted. strParole is passed as it stands, so a caller that
        ' wants spaces inside one word has to add its own quotes.
        Dim oInfo As New ProcessStartInfo("mono", """" & Path.Combine(If(strCartella, strProgramma), "SytaVan.exe") & """ " & strParole)
        oInfo.UseShellExecute = False
        ' HOME makes Mono read the registry that Imposta writes and put its files in this test's
        ' folder.
        oInfo.EnvironmentVariables("HOME") = strHome
        oInfo.EnvironmentVariables("MONO_IOMAP") = "all"
        oInfo.EnvironmentVariables("LANG") = strLang
        ' Only the latest launch is remembered; Ferma, LogBatch and the tests' WaitForExit calls
        ' all act on it.
        oAvviato = Process.Start(oInfo)
        Return oAvviato
    End Function

    Private Sub Ferma()
        ' Does nothing when nothing was started or the launcher has already ended, so a test and
        ' Dispose can both call it.
        If oAvviato IsNot Nothing AndAlso Not oAvviato.HasExited Then
            oAvviato.Kill()
            oAvviato.WaitForExit()
        End If
    End Sub

    ' Runs a tool to its end: its exit code, and what it printed in strUscita.
    Private Function Esegui(ByVal strComando As String, ByVal strArgomenti As String, Optional ByRef strUscita As String = "") As Integer
        Dim oInfo As New ProcessStartInfo(strComando, strArgomenti)
        oInfo.UseShellExecute = False
        oInfo.RedirectStandardOutput = True
        Using oTool As Process = Process.Start(oInfo)
            ' Output is read to the end before WaitForExit so that a full output pipe cannot block
            ' the tool.
            strUscita = oTool.StandardOutput.ReadToEnd
            oTool.WaitForExit()
            Return oTool.ExitCode
        End Using
    End Function

    ' The title of the first window whose title holds strTitolo, waiting 20 s at most; else "".
    Private Function Finestra(ByVal strTitolo As String) As String
        Dim strElenco As String = ""
        ' 100 tries at 200 ms apart make the 20 seconds.
        For i As Integer = 1 To 100
            Esegui("wmctrl", "-l", strElenco)
            For Each strRiga As String In strElenco.Split(ControlChars.Lf)
                ' The whole wmctrl line is returned, not just the title, which is why the tests
                ' compare with EndsWith or against "".
                If strRiga.Contains(strTitolo) Then Return strRiga
            Next
            Threading.Thread.Sleep(200)
        Next
        Return ""
    End Function

    ' The text of a file once it has some, waiting 20 s at most; else "".
    Private Function Attendi(ByVal strFile As String) As String
        For i As Integer = 1 To 100
            ' The length check keeps a log that exists but is still empty from being read too
            ' early.
            If File.Exists(strFile) AndAlso New FileInfo(strFile).Length > 0 Then Return File.ReadAllText(strFile)
            Threading.Thread.Sleep(200)
        Next
        Return ""
    End Function

    Private Function LogBatch(ByVal strCartella As String) As String
        ' The log name carries the process id of the last launch, so a log left by an earlier run
        ' is never read by mistake.
        Return Path.Combine(strCartella, "BusNetBatch_" & oAvviato.Id & ".log")
    End Function

    <Fact>
    Public Sub Avvio_ApreIlMenu()
        Imposta("Business", "Dir", strDati)
        Avvia("mario segreta ditta1 Business")
        ' Under LANG=C the invariant "d" format gives MM/dd/yyyy. The title lists profile, company
        ' and user, with no password.
        Assert.EndsWith("Business - ditta1 - mario - " & Date.Today.ToString("d", Globalization.CultureInfo.InvariantCulture), Finestra("ditta1"))
    End Sub

    <Fact>
    Public Sub Profilo_CartellaCheMancaOChiuso()
        ' When Dir names a folder that does not exist, the batch log is expected in
        ' HOME/.local/share, so that folder is made first.
        Dim strLocale As String = Directory.CreateDirectory(Path.Combine(strHome, ".local/share")).FullName
        Imposta("Prova", "Dir", Path.Combine(strHome, "manca"))
        Avvia("u p c Prova /B x")
        Assert.Contains("Prova /B x", Attendi(LogBatch(strLocale)))
        Ferma()
        ' With "*-*" as Dir, the launcher has to end within 10 s and leave no log.
        Imposta("Prova", "Dir", "*-*")
        Assert.True(Avvia("u p c Prova /B x").WaitForExit(10000))
        Assert.False(File.Exists(LogBatch(strLocale)))
    End Sub

    <Fact>
    Public Sub Batch_LogConLaRigaDiComando()
        ' Business's Dir points at a missing folder, so a log that appears in strDati shows that
        ' profile Prova's own Dir was used.
        Imposta("Business", "Dir", Path.Combine(strHome, "manca"))
        Imposta("Prova", "Dir", strDati)
        Avvia("""Rossi Mario"" segreta ditta3 Prova /B x")
        ' The quoted name comes back as one word, with its space replaced by the *§§§*§§§* marker.
        Assert.Contains("riga di comando: Rossi*§§§*§§§*Mario segreta ditta3 Prova /B x", Attendi(LogBatch(strDati)))
        Ferma()
        Avvia("u p ditta3 Prova /B")
        Assert.Contains("riga di comando: u p ditta3 Prova /B", Attendi(LogBatch(strDati)))
    End Sub

    <Fact>
    Public Sub SenzaMenu_ErroreEFine()
        Dim strCopia As String = Directory.CreateDirectory(Path.Combine(strHome, "programma")).FullName
        For Each strFile As String In Directory.GetFiles(strProgramma)
            ' Every file except BN__MENU.dll is copied, so the menu cannot load; the launcher must
            ' then log the error and end within 20 s.
            If Path.GetFileName(strFile) <> "BN__MENU.dll" Then File.Copy(strFile, Path.Combine(strCopia, Path.GetFileName(strFile)))
        Next
        Imposta("Prova", "Dir", strDati)
        Assert.True(Avvia("u p c Prova /B x", strCopia).WaitForExit(20000))
        Assert.Contains("Error starting Bus.net", File.ReadAllText(LogBatch(strDati)))
    End Sub

    <Fact>
    Public Sub Esclusione_ProgrammiInEsecuzione()
        Imposta("Prova", "Dir", strDati)
        ' Each entry pairs a lock name in /tmp with the program the launcher is expected to name
        ' in its log while that lock is held.
        For Each strRiga As String In {"NtsBusUtilMutex BusAdminTools.exe", "NtsBusAggMutex BUSAGG.EXE", "NtsBusSetupMutex BUSSETUP.EXE"}
            Dim strCoppia() As String = strRiga.Split(" "c)
            ' flock holds /tmp/<name> for as long as sleep 20 runs. The 500 ms pause lets it take
            ' the lock before the launcher starts.
            Using oAltro As Process = Process.Start("flock", "-o /tmp/" & strCoppia(0) & " sleep 20")
                Threading.Thread.Sleep(500)
                Assert.True(Avvia("u p c Prova /B x").WaitForExit(20000))
                Assert.Contains(strCoppia(1), File.ReadAllText(LogBatch(strDati)))
                If strCoppia(0) = "NtsBusSetupMutex" Then
                    ' With DisableMutex set to 1 in the Debug section, the menu is expected to
                    ' open even while the setup lock is held.
                    Imposta("Debug", "DisableMutex", "1")
                    Avvia("u p ditta5 Prova")
                    Assert.NotEqual("", Finestra("ditta5"))
                    Ferma()
                End If
                oAltro.Kill()
            End Using
        Next
    End Sub

    <Fact>
    Public Sub Marcatore_FinoAllaChiusura()
        Imposta("Business", "Dir", strDati)
        Avvia("mario segreta ditta6 Business")
        Assert.NotEqual("", Finestra("ditta6"))
        ' flock -n exits non-zero when the lock is already held, so both locks must stay taken
        ' while the menu is open and be free once it has closed.
        Assert.NotEqual(0, Esegui("flock", "-n /tmp/NtsBusinessMutex true"))
        Assert.NotEqual(0, Esegui("flock", "-n /tmp/Global_NtsBusinessMutex true"))
        ' wmctrl -c closes the window whose title contains ditta6.
        Esegui("wmctrl", "-c ditta6")
        Assert.True(oAvviato.WaitForExit(10000))
        Assert.Equal(0, Esegui("flock", "-n /tmp/NtsBusinessMutex true"))
        Assert.Equal(0, Esegui("flock", "-n /tmp/Global_NtsBusinessMutex true"))
    End Sub

    <Fact>
    Public Sub Aggiornamento_BusaggSeIlNumeroCambia()
        Dim strAgg As String = Directory.CreateDirectory(Path.Combine(strHome, "agg")).FullName
        Dim strBusaggLog As String = Path.Combine(strAgg, "Busagg.log")
        ' The copied stub is expected to write its command line to Busagg.log beside it.
        File.Copy(Path.Combine(strProgramma, "../stubs/Busagg.exe"), Path.Combine(strAgg, "Busagg.exe"))
        ' Aggnumber.txt and the AggNumber setting both say 42, so no update runs and no log
        ' appears.
        File.WriteAllText(Path.Combine(strAgg, "Aggnumber.txt"), "42" & vbCrLf)
        Imposta("Prova", "Dir", strDati)
        Imposta("Prova\Busagg", "BusaggAutoUpdate", "S", "BusAggDir", strAgg, "AggNumber", "42")
        Avvia("u p ditta7 Prova")
        Assert.NotEqual("", Finestra("ditta7"))
        Ferma()
        Assert.False(File.Exists(strBusaggLog))

        ' The numbers now differ (41 against 42). A SytaVan window is expected, Return answers it,
        ' and Busagg is started for the profile's .cfg in the program folder.
        Imposta("Prova\Busagg", "BusaggAutoUpdate", "S", "BusAggDir", strAgg, "AggNumber", "41")
        Avvia("u p c Prova")
        Assert.NotEqual("", Finestra("SytaVan"))
        Esegui("xdotool", "key Return")
        Assert.True(oAvviato.WaitForExit(10000))
        Assert.Contains("/FILEPROFILO=" & strProgramma & "\Prova.cfg /BUSNET /SILENT", Attendi(strBusaggLog))

        ' with a user, through CreateProcessWithLogonW, that runs the command line with / for \
        File.Delete(strBusaggLog)
        ' BusAggPwd is given as Base64, the form PwdDeCript decodes.
        Imposta("Prova\Busagg", "BusaggAutoUpdate", "S", "BusAggDir", strAgg, "AggNumber", "41", "BusAggUser", "DOM\admin", "BusAggPwd", "cGFzcw==")
        Avvia("u p c Prova")
        Assert.NotEqual("", Finestra("SytaVan"))
        Esegui("xdotool", "key Return")
        Assert.True(oAvviato.WaitForExit(10000))
        Assert.Contains("/FILEPROFILO=" & strProgramma & "/Prova.cfg /BUSNET /SILENT", Attendi(strBusaggLog))
    End Sub

    <Fact>
    Public Sub Data_AnnoAQuattroCifre()
        Imposta("Business", "Dir", strDati)
        ' Under fr_BE the title date is expected as dd-MM-yyyy, with a four-digit year.
        Avvia("mario segreta ditta8 Business", Nothing, "fr_BE.UTF-8")
        Assert.EndsWith(" - " & Date.Today.ToString("dd-MM-yyyy"), Finestra("ditta8"))
    End Sub

    <Fact>
    Public Sub CheckBusProfilo_QuartaParola()
        Using oLauncher As New FRMBUSNET
            Dim bUserXXX As Boolean
            ' The profile is expected from the fourth word. When that word is missing or ".", the
            ' result is expected to be Business.
            Assert.Equal("Prova", oLauncher.CheckBusProfilo("u p c Prova /B x", bUserXXX))
            Assert.Equal("Prova", oLauncher.CheckBusProfilo("u p c Prova", bUserXXX))
            Assert.Equal("Business", oLauncher.CheckBusProfilo("u p c .", bUserXXX))
            Assert.Equal("Business", oLauncher.CheckBusProfilo("u p c", bUserXXX))
            Assert.Equal("Business", oLauncher.CheckBusProfilo("", bUserXXX))
            Assert.False(bUserXXX)
            ' A first word of "xxx" is expected to set bUserXXX; none of the calls before it did.
            oLauncher.CheckBusProfilo("xxx p c Prova", bUserXXX)
            Assert.True(bUserXXX)
        End Using
    End Sub

    <Fact>
    Public Sub InitMenu_ParoleSenzaPassword()
        Using oMenu As New FRMMENU, oLauncher As New Form
            Assert.True(oMenu.InitMenu("Rossi*§§§*§§§*Mario segreta Ditta*§§§*§§§*Uno Business", strProgramma, oLauncher, Nothing, strDati))
            Assert.Equal("Business - Ditta Uno - Rossi Mario - " & Date.Today.ToShortDateString, oMenu.Text)
            ' The first control is expected to be the label that shows strDir.
            Assert.Equal(strDati, oMenu.Controls(0).Text)
            oMenu.InitMenu(". . . Business", strProgramma, oLauncher, Nothing, strDati)
            Assert.Equal("Business - " & Date.Today.ToShortDateString, oMenu.Text)
            ' A single word is taken as the user, so the title holds only that word and the date.
            oMenu.InitMenu("mario", strProgramma, oLauncher, Nothing, strDati)
            Assert.Equal("mario - " & Date.Today.ToShortDateString, oMenu.Text)
        End Using
    End Sub

    <Fact>
    Public Sub PwdDeCript_PasswordNelSecondoArgomento()
        Dim oStd As Object = New CLN__STD
        Dim strPwd As String = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("pàss wörd"))
        ' The same variable is both the input and the ByRef output; the input is read before
        ' strOut is assigned. The accents and the space survive the UTF-8 round trip.
        oStd.PwdDeCript(strPwd, strPwd)
        Assert.Equal("pàss wörd", strPwd)
    End Sub

End Class
