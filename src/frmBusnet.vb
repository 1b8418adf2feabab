Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports System.IO

Imports System.Runtime.InteropServices
Imports System.Reflection

Imports System.Threading


''' <summary>
''' Invisible host form that starts the application. It loads a helper object by reflection and
''' reads settings through it, checks the named mutexes of other tools, may hand off to an external
''' updater, then loads and shows the menu form. Closing it releases the mutexes it created.
''' </summary>
Public Class FRMBUSNET

#Region "Definizione variabili per CodeAccessSecurity.bs"
    ''' <summary>
    ''' Late-bound instance of the type loaded from BN__STD.DLL in the Shown handler. Settings
    ''' reads, the debug-mode check and password handling all go through it, so the mutex and update
    ''' methods can only work after that load has succeeded.
    ''' </summary>
    Private oStd As Object = Nothing
    ''' <summary>
    ''' Returns a mutex handle as Integer. NtsMutexCrea reads Err.LastDllError right after each call
    ''' to tell whether the named mutex already existed.
    ''' </summary>
    Private Declare Function CreateMutex Lib "kernel32" Alias "CreateMutexA" (ByRef lpMutexAttributes As SECURITY_ATTRIBUTES, ByVal bInitialOwner As Integer, ByVal lpName As String) As Integer
    Private Declare Function OpenMutex Lib "kernel32" Alias "OpenMutexA" (ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Integer, ByVal lpName As String) As Integer
    Private Declare Function ReleaseMutex Lib "kernel32" (ByVal hMutex As Integer) As Integer
    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer


    '  Costanti necessarie per la creazione della Mutex
    Private Declare Function SetSecurityDescriptorDacl Lib "advapi32.dll" (ByVal pSecurityDescriptor As IntPtr, ByVal bDaclPresent As Integer, ByVal pDacl As Byte, ByVal bDaclDefaulted As Integer) As Integer
    Private Declare Function InitializeSecurityDescriptor Lib "advapi32.dll" (ByVal pSecurityDescriptor As IntPtr, ByVal dwRevision As Integer) As Integer
    ''' <summary>
    ''' CaricaAgg uses this to turn a launch error code that has no message of its own into system
    ''' text, written into a space-padded buffer.
    ''' </summary>
    Private Declare Function FormatMessage Lib "kernel32" Alias "FormatMessageA" (ByVal dwFlags As Int32, ByVal lpSource As IntPtr, ByVal dwMessageId As Int32, ByVal dwLanguageId As Int32, ByVal lpBuffer As String, ByVal nSize As Int32, ByVal Args As IntPtr) As Int32
    Private Const MAX_PATH As Int64 = 260
    Private Const LB_SETTABSTOPS As Int64 = &H192

    Private Const FORMAT_MESSAGE_FROM_SYSTEM As Int64 = &H1000
    Private Const FORMAT_MESSAGE_IGNORE_INSERTS As Int64 = &H200
    Private Const FORMAT_MESSAGE_MAX_WIDTH_MASK As Int64 = &HFF
    Private Const FORMAT_MESSAGE_ARGUMENT_ARRAY As Int64 = &H2000

    Private Const SECURITY_DESCRIPTOR_REVISION = 1

    ''' <summary>
    ''' Compared with Err.LastDllError after CreateMutex to detect that another process had already
    ''' created the global mutex.
    ''' </summary>
    Private Const ERROR_ALREADY_EXISTS As Int64 = 183&

    Private Const STANDARD_RIGHTS_REQUIRED As Int32 = &HF0000
    Private Const SYNCHRONIZE As Int32 = &H100000
    Private Const MUTANT_QUERY_STATE As Int32 = &H1
    ''' <summary>
    ''' Access requested by NtsMutexTrova. OpenMutex returns 0 both when the mutex does not exist
    ''' and when this access is refused, and either case counts as not found.
    ''' </summary>
    Private Const MUTEX_ALL_ACCESS As Int32 = &H1F0001

    '      dwLogonFlags
    Private Const LOGON_WITH_PROFILE As Int32 = &H1
    '      dwCreationFlags
    Private Const CREATE_DEFAULT_ERROR_MODE As Int32 = &H4000000

    ''' <summary>
    ''' Marshalled to CreateProcessWithLogonW. CaricaAgg zero-fills it and sets only cb from
    ''' Marshal.SizeOf, so every other startup option keeps its default.
    ''' </summary>
    Public Structure STARTUP_INFO
        Dim cb As Int32
        Dim lpReserved As Int32
        <MarshalAs(UnmanagedType.LPTStr)> _
        Dim lpDesktop As String
        <MarshalAs(UnmanagedType.LPTStr)> _
        Dim lpTitle As String
        Dim dwX As Int32
        Dim dwY As Int32
        Dim dwXSize As Int32
        Dim dwYSize As Int32
        Dim dwXCountChars As Int32
        Dim dwYCountChars As Int32
        Dim dwFillAttribute As Int32
        Dim dwFlags As Int32
        Dim wShowWindow As Int16
        Dim cbReserved2 As Int16
        Dim lpReserved2 As Int32
        Dim hStdInput As Int32
        Dim hStdOutput As Int32
        Dim hStdError As Int32
    End Structure
    Public Structure PROCESS_INFO 'Needed to create the procces
        Dim hProcess As IntPtr
        Dim hThread As IntPtr
        Dim dwProcessId As Int32
        Dim dwThreadId As Int32
    End Structure
    ''' <summary>
    ''' Passed ByRef to CreateMutex. NtsMutexCrea points lpSecurityDescriptor at the unmanaged
    ''' descriptor buffer it allocates.
    ''' </summary>
    Public Structure SECURITY_ATTRIBUTES
        Dim nLength As Int32
        Dim lpSecurityDescriptor As Int32
        Dim bInheritHandle As Int32
    End Structure
    Private Structure ACL
        Dim AclRevision As Byte
        Dim Sbz1 As Byte
        Dim AclSize As Int32
        Dim AceCount As Int32
        Dim Sbz2 As Int32
    End Structure
    ''' <summary>
    ''' NtsMutexCrea uses this only to size and zero the unmanaged buffer that
    ''' InitializeSecurityDescriptor then fills.
    ''' </summary>
    Private Structure SECURITY_DESCRIPTOR
        Dim Revision As Byte
        Dim Sbz1 As Byte
        Dim Control As Int32
        Dim Owner As Int32
        Dim Group As Int32
        Dim sACL As ACL
        Dim Dacl As ACL
    End Structure

    ''' <summary>
    ''' SetLastError is on, so after a zero return Err.LastDllError holds the Win32 failure code
    ''' that CaricaAgg switches on.
    ''' </summary>
    <DllImport("advapi32.dll", EntryPoint:="CreateProcessWithLogonW", SetLastError:=True)> _
    Public Shared Function CreateProcessWithLogonW(
          <MarshalAs(UnmanagedType.LPWStr)> ByVal lpUsername As String,
          <MarshalAs(UnmanagedType.LPWStr)> ByVal lpDomain As String,
          <MarshalAs(UnmanagedType.LPWStr)> ByVal lpPassword As String,
          ByVal dwLogonFlags As Int32,
          <MarshalAs(UnmanagedType.LPWStr)> ByVal lpApplicationName As String,
          <MarshalAs(UnmanagedType.LPWStr)> ByVal lpCommandLine As String,
          ByVal lpCreationFlags As Int32,
          ByVal lpVoid As Int32,
          <MarshalAs(UnmanagedType.LPWStr)> ByVal lpCurrentDirectory As String,
          ByRef lpStartupInfo As STARTUP_INFO,
          ByRef lpProcessInfo As PROCESS_INFO) As Integer
    End Function

    Private Declare Function GetLastError Lib "kernel32" () As Long

#Region "Gestione Icona - API"
    ' Function to return the icon.
    Declare Function ExtractIcon Lib "shell32.dll" Alias "ExtractIconExA" (ByVal lpszFile As String, ByVal nIconIndex As Integer, ByRef phiconLarge As Integer, ByRef phiconSmall As Integer, ByVal nIcons As Integer) As Integer
#End Region

#End Region

#Region "Loading"
    ''' <summary>
    ''' Collapses the form to 1x1 and makes it fully transparent, so it can stay open unseen while
    ''' the Shown handler starts the menu.
    ''' </summary>
    Private Sub fmBusnet_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Height = 0
        Me.Width = 0
        Me.MaximumSize = New Size(1, 1)
        Me.Size = Me.MaximumSize
        Me.Opacity = 0
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.SizableToolWindow

        ' Index 0 asks for the first icon embedded in the running executable.
        Me.Icon = ReturnIcon(Application.ExecutablePath, 0)

    End Sub

    ''' <summary>
    ''' This launcher creates bsMTXBus at startup. The Util, Agg and Setup names are only probed,
    ''' and startup stops if any of them exists.
    ''' </summary>
    Public Const bsMTXBus As String = "NtsBusinessMutex"
    Public Const bsMTXUtl As String = "NtsBusUtilMutex"
    Public Const bsMTXSet As String = "NtsBusSetupMutex"
    Public Const bsMTXAgg As String = "NtsBusAggMutex"
    Public Const bsMTXSrv As String = "NtsBusServMutex"

    ''' <summary>
    ''' Handles filled by NtsMutexCrea for the Global and the unprefixed mutex. A value of 0 means
    ''' no handle is held, and NtsMutexElimina relies on that to skip the release.
    ''' </summary>
    Public glNtsMutexGlobal As Integer
    Public glNtsMutexLocal As Integer

    ''' <summary>
    ''' Asks ExtractIconEx for one icon at Index. Only the large handle is tested, so a zero large
    ''' handle returns Nothing even when small is requested.
    ''' </summary>
    Private Function ReturnIcon(ByVal Path As String, ByVal Index As Integer, Optional ByVal small As Boolean = False) As System.Drawing.Icon
        Dim Icon, iconSmall As Integer
        Call ExtractIcon(Path, Index, Icon, iconSmall, 1)
        If Icon Then
            If Not small Then
                Return System.Drawing.Icon.FromHandle(New System.IntPtr(Icon))
            Else
                Return System.Drawing.Icon.FromHandle(New System.IntPtr(iconSmall))
            End If
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Set in Shown when the command line holds a /B token. From then on, messages go to the log
    ''' through WriteMsgBoxToLog instead of message boxes, and the auto-update step is skipped.
    ''' </summary>
    Public bBatch As Boolean = False

    ''' <summary>
    ''' Folder for the batch log. Shown replaces it with the profile's Dir setting when that folder
    ''' exists, and otherwise resets it to the local application data folder.
    ''' </summary>
    Public DirP As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
    ''' <summary>
    ''' Rebuilt in Shown as space-separated arguments, with spaces inside an argument replaced by a
    ''' marker, so CheckBusProfilo and the /B test can split on single spaces. It is then handed to
    ''' the menu as it stands.
    ''' </summary>
    Public strParam As String = ""

    ''' <summary>
    ''' Startup runs in this order: build the parameters, load the helper, pick the profile and log
    ''' folder, force the date format, register the Remoting channel, probe conflicting mutexes,
    ''' maybe run the updater, create the main mutex, then load and show the menu. Each failure
    ''' closes this form and stops the sequence, so later steps can assume the earlier ones
    ''' succeeded.
    ''' </summary>
    Private Sub fmBusnet_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Shown
        Dim i As Integer
        Dim bDisableMutex As Boolean
        Dim strArchivio As String = ""
        Dim strPathAgg As String = Application.StartupPath

        Dim asmStd As [Assembly]
        Dim typeClasseStd As Type
        Dim t As Type
        Dim mGenerico As [Assembly] = Nothing

        Dim Obj As Object = Nothing

        Dim bAutoUpdate As Boolean = False

        If My.Application.CommandLineArgs.Count > 0 Then
            For i = 0 To My.Application.CommandLineArgs.Count - 1
                ' For example, the arguments xxx, pwd, . and "My Prof" give "xxx pwd .
                ' My*§§§*§§§*Prof " before trimming, which keeps the token count intact for the
                ' positional parsing.
                strParam = strParam & My.Application.CommandLineArgs.Item(i).ToString.Replace(" ", "*§§§*§§§*") & " "
            Next
        End If

        If strParam = "" Then
            ' With no arguments, this default makes CheckBusProfilo return Business, which is its
            ' fourth token.
            strParam = ". . . Business"
        Else
            strParam = Trim(strParam)
        End If

        Try
            ' The helper must load first because the profile lookup, the mutex creation and the
            ' update check all call into oStd. bBatch is still False here, so a failure always
            ' shows a message box.
            asmStd = System.Reflection.Assembly.LoadFrom(strPathAgg & "\BN__STD.DLL")
            typeClasseStd = asmStd.GetType("SytaVan.CLN__STD", True, True)
            oStd = Activator.CreateInstance(typeClasseStd)
        Catch ex As Exception
            If bBatch = False Then
                MsgBox("Error starting Bus.net: " & ex.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "Messaggio di Business NET")
            Else
                WriteMsgBoxToLog("Error starting Bus.net: " & ex.ToString, True)
            End If
            Me.Close()
            Return
        End Try

        ' A literal is passed for the ByRef flag, so the XXX-user result is discarded here.
        strArchivio = CheckBusProfilo(strParam, False)

        DirP = oStd.GetSettingReg("Business", strArchivio, "Dir", "")

        ' The stored value *-* is treated as a request to stop without starting.
        If DirP = "*-*" Then
            Me.Close()
            Exit Sub
        End If

        If Not System.IO.Directory.Exists(DirP) Then
            DirP = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        End If

        ' Padding with spaces lets /B match as a whole token at either end. "xxx pwd . Prof /B"
        ' becomes " XXX PWD . PROF /B ", which contains " /B ", while /BX would not match.
        If (" " & strParam.ToUpper & " ").IndexOf(" /B ") > -1 Then
            bBatch = True
            ' Passing False starts a fresh log for this process id, and later batch messages
            ' append to it.
            WriteMsgBoxToLog("Busness NET Avviato con la seguente riga di comando: " & strParam, False)
        End If

        Try
            ' Forces four-digit years, so a short pattern dd/MM/yy becomes dd/MM/yyyy. A new
            ' culture is built because the current one may be read-only, and it is applied to this
            ' thread only.
            Dim sDateFormat As String = Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern
            If sDateFormat.IndexOf("yyyy") = -1 Then
                sDateFormat = sDateFormat.Replace("yy", "yyyy")
                Dim newDateCulture As New System.Globalization.CultureInfo(Threading.Thread.CurrentThread.CurrentCulture.Name)
                newDateCulture.DateTimeFormat.ShortDatePattern = sDateFormat
                Threading.Thread.CurrentThread.CurrentCulture = newDateCulture
            End If
        Catch ex As Exception
            If bBatch = False Then
                MsgBox("Error starting Bus.net during set DATETIME format: " & ex.ToString)
            Else
                WriteMsgBoxToLog("Error starting Bus.net during set DATETIME format: " & ex.ToString, True)
            End If
            Me.Close()
            Return
        End Try
        ' Registers a client-only TCP channel for .NET Remoting in this process, with
        ' ensureSecurity False.
        ChannelServices.RegisterChannel(New Tcp.TcpClientChannel, False)

        glNtsMutexGlobal = 0
        glNtsMutexLocal = 0

        ' Any nonzero numeric value of Debug\DisableMutex skips every mutex probe and the mutex
        ' creation. Val of non-numeric text gives 0, which leaves the checks on.
        bDisableMutex = Val(oStd.GetSettingReg("Business", "Debug", "DisableMutex", "0")) <> 0
        If bDisableMutex = False Then
            ' Each probe stops startup while the matching tool holds its mutex: the admin tool,
            ' the updater or the setup program.
            If NtsMutexTrova(bsMTXUtl) Then
                If bBatch = False Then
                    MsgBox("Il programma BusAdminTools.exe è in esecuzione. Chiuderlo prima di eseguire l'applicazione.", MsgBoxStyle.Exclamation, "Messaggio di Business Net")
                Else
                    WriteMsgBoxToLog("Il programma BusAdminTools.exe è in esecuzione. Chiuderlo prima di eseguire l'applicazione.", True)
                End If
                Me.Close()
                Exit Sub
            End If
            If NtsMutexTrova(bsMTXAgg) = True Then
                If bBatch = False Then
                    MsgBox("Uno o più componenti di Business, sotto indicati, sono attualmente in esecuzione:" & vbCrLf & vbCrLf & "BUSAGG.EXE (Installazione aggiornamenti)" & vbCrLf & vbCrLf & "Chiudere tutte le istanze dei programmi prima di eseguire l'applicazione.", MsgBoxStyle.Exclamation, "Messaggio di Business Net ")
                Else
                    WriteMsgBoxToLog("Uno o più componenti di Business, sotto indicati, sono attualmente in esecuzione:" & vbCrLf & vbCrLf & "BUSAGG.EXE (Installazione aggiornamenti)" & vbCrLf & vbCrLf & "Chiudere tutte le istanze dei programmi prima di eseguire l'applicazione.", True)
                End If
                Me.Close()
                Exit Sub
            End If

            If NtsMutexTrova(bsMTXSet) = True Then
                If bBatch = False Then
                    MsgBox("Uno o più componenti di Business, sotto indicati, sono attualmente in esecuzione:" & vbCrLf & vbCrLf & "BUSSETUP.EXE (Installazione di Business) " & vbCrLf & vbCrLf & "Chiudere tutte le istanze dei programmi prima di eseguire l'applicazione.", MsgBoxStyle.Exclamation, "Messaggio di Business Net")
                Else
                    WriteMsgBoxToLog("Uno o più componenti di Business, sotto indicati, sono attualmente in esecuzione:" & vbCrLf & vbCrLf & "BUSSETUP.EXE (Installazione di Business) " & vbCrLf & vbCrLf & "Chiudere tutte le istanze dei programmi prima di eseguire l'applicazione.", True)
                End If
                Me.Close()
                Exit Sub
            End If
        End If

        If bBatch = False Then
            ' Auto-update is considered only in interactive mode, and any stored value other than
            ' N turns it on.
            bAutoUpdate = oStd.GetSettingReg("BUSINESS", UCase(strArchivio) & "\BUSAGG", "BusaggAutoUpdate", "N") <> "N"

            If bAutoUpdate = True Then
                If bDisableMutex = False Then
                    ' With mutexes enabled, the update check runs only when no other process holds
                    ' bsMTXBus, so an instance started while another is running skips it.
                    If Not NtsMutexTrova(bsMTXBus) Then
                        ' False from CaricaAgg means the updater was launched or CaricaAgg failed,
                        ' and in both cases startup must stop.
                        If CaricaAgg() = False Then
                            Me.Close()
                            Exit Sub
                        End If
                    End If
                Else
                    If CaricaAgg() = False Then
                        Me.Close()
                        Exit Sub
                    End If
                End If
            End If
        End If
        If bDisableMutex = False Then
            ' Created after the update step, so the bsMTXBus probe above only sees other
            ' instances. The ByRef exists flag receives a literal and is ignored.
            NtsMutexCrea(bsMTXBus, False)
        End If

        Try
            mGenerico = System.Reflection.Assembly.LoadFrom(strPathAgg & "\BN__MENU.DLL")
            t = mGenerico.GetType("SytaVan.FRMMENU", True, True)
            Obj = Activator.CreateInstance(t)
            ' InitMenu is late-bound and gets the parameters, the startup path, this form, Nothing
            ' and the log folder. A False result closes the launcher.
            Dim return_value As Object = Obj.InitMenu(strParam, strPathAgg, Me, Nothing, DirP)

            If Not return_value Then
                Me.Close()
                Exit Sub
            End If

            Me.BringToFront()
            ' Show is late-bound, and this hidden form stays open. When it closes, its FormClosing
            ' handler releases the mutexes.
            Obj.show()
            Obj.BringToFront()
        Catch ex As Exception
            If bBatch = False Then
                MsgBox("Error starting Bus.net: " & ex.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "Messaggio di Business NET")
            Else
                WriteMsgBoxToLog("Error starting Bus.net: " & ex.ToString, True)
            End If
            Me.Close()
            Return
        End Try
    End Sub
#End Region

#Region "Creazione Mutex"
    ''' <summary>
    ''' Runs on every close path, including each early exit of Shown. Exceptions are swallowed so
    ''' that closing cannot fail.
    ''' </summary>
    Private Sub fmBusnet_Unload(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        Try

            Call NtsMutexElimina()
        Catch ex As Exception
        End Try
    End Sub


#Region "aggiornamenti"
    ''' <summary>
    ''' True means startup continues: no update is needed, the update files are missing, or the
    ''' launch failed. False means the updater was started and this form closed, or an unexpected
    ''' error hit the outer Catch, leaving the initial False.
    ''' </summary>
    Public Overridable Function CaricaAgg() As Boolean
        CaricaAgg = False
        Dim bUserXXX As Boolean = False

        Dim strCommandLine As String
        Dim Res As Integer

        Dim ProcessInfo As PROCESS_INFO
        Dim sa As SECURITY_ATTRIBUTES

        Dim strPwd As String = ""
        Dim strArchivio As String = ""

        Dim i As Integer = 0
        Dim intAggInstallato As Integer = 0

        Dim aggnumber As Integer = 0

        Dim strUser As String = ""

        Dim sr As StreamReader
        Dim SI As STARTUP_INFO

        Dim strDominio As String
        '********** Selezione versione di Business *************
        Try

            Dim strBusAggDir As String

            ' Recomputes the profile from strParam to build the profile's BUSAGG settings key.
            strArchivio = CheckBusProfilo(strParam, bUserXXX)
            strBusAggDir = oStd.GetSettingReg("BUSINESS", UCase(strArchivio) & "\BUSAGG", "BusAggDir", "")

            ' Ensures a trailing backslash, so \\srv\agg becomes \\srv\agg\. An empty setting
            ' stays empty, so the files below are then looked up relative to the current
            ' directory.
            If strBusAggDir.Length > 0 Then
                If strBusAggDir.Substring(strBusAggDir.Length - 1) <> "\" Then
                    strBusAggDir = strBusAggDir & "\"
                End If
            End If

            ' Val turns a missing or non-numeric setting into 0.
            intAggInstallato = Val(oStd.GetSettingReg("BUSINESS", UCase(strArchivio) & "\BUSAGG", "AggNumber", "0"))
            aggnumber = intAggInstallato

            ' A missing Aggnumber.txt or an unreachable server lets startup continue without an
            ' update.
            If Not System.IO.File.Exists(strBusAggDir & "Aggnumber.txt") Then
                MsgBox("Non esiste il file '" & strBusAggDir & "Aggnumber.txt'," & vbCrLf & "o il Server non è raggiungibile.", MsgBoxStyle.Exclamation)
                Return True
            Else
                sr = New StreamReader(strBusAggDir & "Aggnumber.txt")
                ' Only the first line is read, and an empty file leaves aggnumber equal to the
                ' installed number, which counts as up to date. Any difference, higher or lower,
                ' starts the update; for example, 41 installed with 42 on the server proceeds.
                If Not sr.EndOfStream Then
                    aggnumber = Val(sr.ReadLine)
                End If
                sr.Close()
                If aggnumber = intAggInstallato Then
                    Return True
                End If
            End If

            strUser = oStd.GetSettingReg("BUSINESS", UCase(strArchivio) & "\BUSAGG", "BusAggUser", "")
            strPwd = oStd.GetSettingReg("BUSINESS", UCase(strArchivio) & "\BUSAGG", "BusAggPwd", "")

            If Not System.IO.File.Exists(strBusAggDir & "Busagg.exe") Then
                MsgBox("Attenzione: non è possibile avviare la procedura di aggiornamento in quanto non è stato trovato il file '" & strBusAggDir & "Busagg.exe'", MsgBoxStyle.Exclamation)
                Return True
            Else
                MsgBox("Attenzione: sul server è presente un aggiornamento di Business. Business NET verrà chiuso e verrà avviata la procedura di aggiornamento", MsgBoxStyle.Information)
                ' Passes the profile file from the startup folder plus /BUSNET and /SILENT, e.g.
                ' /FILEPROFILO="<startup folder>\Business.cfg" /BUSNET /SILENT.
                strCommandLine = "/FILEPROFILO=""" & Application.StartupPath & "\" & strArchivio & ".cfg"" /BUSNET /SILENT"

                Try

                    sa.bInheritHandle = True
                    sa.nLength = System.Runtime.InteropServices.Marshal.SizeOf(sa)
                    sa.lpSecurityDescriptor = IntPtr.Zero

                    SI = New STARTUP_INFO
                    ' The API reads cb to learn the size of the structure it was given.
                    SI.cb = Marshal.SizeOf(SI)

                    If strUser.Trim <> "" Then

                        ' A user written as DOMAIN\name is split at the first backslash into
                        ' domain and name. Without a backslash the domain is empty.
                        i = strUser.IndexOf("\")
                        If i < 0 Then
                            strDominio = ""
                        Else
                            strDominio = strUser.Substring(0, i)
                            strUser = strUser.Substring(i + 1)
                        End If

                        ' strPwd as left after the PwdDeCript call is the password sent to the
                        ' logon call.
                        oStd.PwdDeCript(strPwd, strPwd)
                        ' No application name is given, so the command line has to start with the
                        ' updater path. The updater folder becomes its working directory, and
                        ' LOGON_WITH_PROFILE loads the given user's profile.
                        Res = CreateProcessWithLogonW(strUser, strDominio, strPwd, LOGON_WITH_PROFILE, Nothing, strBusAggDir & "Busagg.exe " & strCommandLine, CREATE_DEFAULT_ERROR_MODE, 0, strBusAggDir, SI, ProcessInfo)

                        If Res = 0 Then
                            ' The messages treat 1326 and 1783 as a wrong domain, user or password
                            ' and 2 as a missing program. Any other code is turned into system
                            ' text, and every case returns True so startup continues without
                            ' updating.
                            Dim lLastError As Int32 = Err.LastDllError

                            Select Case lLastError
                                Case 1326, 1783
                                    MsgBox("Errore in fase di avvio di avvio aggiornamenti:" & vbCrLf & "dominio, utente o password errati o non impostati (o utente non di tipo administrator). Errore: " & vbCrLf & lLastError.ToString, MsgBoxStyle.Exclamation, "Messaggio di Busagg")
                                Case 2
                                    MsgBox("Errore in fase di avvio di avvio aggiornamenti:" & vbCrLf & " programma " & strBusAggDir & "Busagg.exe' non trovato. Errore: " & vbCrLf & lLastError.ToString, MsgBoxStyle.Exclamation, "Messaggio di Busagg")
                                Case Else
                                    Dim strMessaggio As String = Space(200)
                                    FormatMessage(FORMAT_MESSAGE_FROM_SYSTEM, 0, lLastError, 0, strMessaggio, 200, 0)

                                    MsgBox("Errore in fase di avvio di avvio aggiornamenti:" & vbCrLf & " Errore: " & vbCrLf & lLastError.ToString & " - Messaggio:" & strMessaggio.Trim, MsgBoxStyle.Exclamation, "Messaggio di Busagg")
                            End Select
                            Return True
                        End If
                    Else
                        ' With no user configured, the updater runs under the current account.
                        Process.Start(strBusAggDir & "Busagg.exe", strCommandLine)
                    End If
                    ' Closing triggers FormClosing, which releases any mutex handles held. The
                    ' caller also closes and stops on False.
                    Me.Close()
                    Return False
                Catch ex As Exception
                    MsgBox("Errore in fase di avvio '" & strBusAggDir & "Busagg.exe' per installazione aggiornamenti." & vbCrLf & "Gli aggiornamenti non verranno caricati." & vbCrLf & vbCrLf & vbCrLf & "Errore: " & vbCrLf & ex.ToString)
                    Return True
                End Try


            End If

        Catch ex As Exception
            ' Falls through with the initial False, so the caller also stops startup.
            MsgBox("Error starting Business NET - CaricaAgg: " & ex.ToString)
            Me.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns the fourth space-separated token of the command as the profile, and sets bUserXXX
    ''' when the first token is XXX in any case. Fewer than three spaces, or a token of . or empty,
    ''' gives Business. The position names count from the first space: intPosPrimoSpazio is really
    ''' the second space.
    ''' </summary>
    Function CheckBusProfilo(ByVal strComando As String, ByRef bUserXXX As Boolean) As String
        Dim strProfilo As String = "Business"
        Dim intPos As Integer
        Dim intPosPrimoSpazio As Integer
        Dim intPosSecondoSpazio As Integer
        Dim intPosTerzoSpazio As Integer
        Dim i As Integer
        Dim strStringaPulita As String

        If Len(Trim(strComando)) = 0 Then
        Else
            strStringaPulita = strComando
            intPos = InStr(1, strStringaPulita, " ")

            If intPos Then
                ' Ho trovato uno spazio
                intPosPrimoSpazio = InStr(intPos + 1, strStringaPulita, " ")
                If Trim(Strings.Left(strStringaPulita, intPos - 1)).ToUpper = "XXX" Then
                    bUserXXX = True
                End If
            End If

            If intPosPrimoSpazio Then
                intPosSecondoSpazio = InStr(intPosPrimoSpazio + 1, strStringaPulita, " ")
            End If

            If intPosSecondoSpazio Then
                intPosTerzoSpazio = InStr(intPosSecondoSpazio + 1, strStringaPulita, " ")
            Else
            End If

            If intPosTerzoSpazio Then
                i = InStr(intPosTerzoSpazio + 1, strStringaPulita, " ")
                ' Example: "xxx pwd . Prof /B" has spaces at 4, 8, 10 and 15, so Mid takes 4
                ' characters starting at 11, giving Prof.
                strProfilo = Mid(strStringaPulita, intPosSecondoSpazio + 1, intPosTerzoSpazio - intPosSecondoSpazio - 1)
            ElseIf intPosSecondoSpazio Then
                ' Example: ". . . Business" has its third space at 6 and no fourth, so the rest
                ' from position 7, Business, is taken.
                strProfilo = Mid(strStringaPulita, intPosSecondoSpazio + 1)
            End If
            If strProfilo = "." Or strProfilo = "" Then
                strProfilo = "Business"
            End If
        End If
        Return strProfilo 'radice 
    End Function
#End Region


#Region "CreaCriteri"
    ''' <summary>
    ''' Creates a Global mutex, requested as initially owned, and an unprefixed one, not owned.
    ''' bExist reports that the global name already existed. Returns False without creating anything
    ''' when oStd reports debug mode or the descriptor set-up fails.
    ''' </summary>
    Function NtsMutexCrea(ByVal strMutexName As String, ByRef bExist As Boolean) As Boolean
        Dim retVal As Long
        Dim ErrNum As Long

        Dim sdec As SECURITY_DESCRIPTOR
        Dim descriptor As IntPtr
        Dim sa As SECURITY_ATTRIBUTES

        bExist = False
        glNtsMutexGlobal = 0
        glNtsMutexLocal = 0

        If oStd.IsDebugMode Then

            NtsMutexCrea = False
            Exit Function

        End If

        ' Allocates an unmanaged buffer the size of SECURITY_DESCRIPTOR and copies the zeroed
        ' structure into it, giving InitializeSecurityDescriptor memory to fill.
        descriptor = Marshal.AllocCoTaskMem(Marshal.SizeOf(sdec))
        Marshal.StructureToPtr(sdec, descriptor, False)
        retVal = InitializeSecurityDescriptor(descriptor, SECURITY_DESCRIPTOR_REVISION)
        ErrNum = Err.LastDllError
        If retVal = 0 Then
            Marshal.FreeCoTaskMem(descriptor)
            NtsMutexCrea = False
            Exit Function
        End If

        ' A present but null DACL puts no access restrictions on the mutexes, so other accounts
        ' and sessions can open them by name.
        retVal = SetSecurityDescriptorDacl(descriptor, 1, 0, 0)
        ErrNum = Err.LastDllError
        If retVal = 0 Then
            Marshal.FreeCoTaskMem(descriptor)
            NtsMutexCrea = False
            Exit Function
        End If

        sa.lpSecurityDescriptor = descriptor
        sa.bInheritHandle = 1
        ' Len of the structure gives its size in bytes, which the API expects in nLength.
        sa.nLength = Len(sa)

        ' If the mutex already exists, CreateMutex still returns a handle to it but does not grant
        ' ownership, and the last error is ERROR_ALREADY_EXISTS.
        retVal = CreateMutex(sa, 1, "Global\" & strMutexName)

        ErrNum = Err.LastDllError
        If ErrNum = ERROR_ALREADY_EXISTS Then
            bExist = True
        End If

        glNtsMutexGlobal = retVal
        ' Under Terminal Services, an unprefixed name goes into the session's local namespace.
        retVal = CreateMutex(sa, 0&, strMutexName)
        ErrNum = Err.LastDllError
        ' The descriptor is freed only after both CreateMutex calls, since both use it.
        Marshal.FreeCoTaskMem(descriptor)

        glNtsMutexLocal = retVal

        NtsMutexCrea = True

    End Function

    ''' <summary>
    ''' Releases and closes each held handle, then zeroes its field, so a second call does nothing.
    ''' </summary>
    Function NtsMutexElimina() As Boolean
        NtsMutexElimina = False
        Try
            If glNtsMutexGlobal <> 0 Then
                ReleaseMutex(glNtsMutexGlobal)
                CloseHandle(glNtsMutexGlobal)
                glNtsMutexGlobal = 0
            End If
            If glNtsMutexLocal <> 0 Then
                ReleaseMutex(glNtsMutexLocal)
                CloseHandle(glNtsMutexLocal)
                glNtsMutexLocal = 0
            End If
            NtsMutexElimina = True
        Catch ex As Exception
            NtsMutexElimina = False
        End Try
    End Function
    ''' <summary>
    ''' Tests whether a mutex exists by opening it, first by its plain name and then with the Global
    ''' prefix, and closes the handle at once. An open that fails for any reason counts as not
    ''' found.
    ''' </summary>
    Function NtsMutexTrova(ByVal strMutexName As String) As Boolean

        Dim hMutex As Integer
        Try
            hMutex = OpenMutex(MUTEX_ALL_ACCESS, False, strMutexName)
            If hMutex = 0 Then hMutex = OpenMutex(MUTEX_ALL_ACCESS, False, "Global\" & strMutexName)
            If hMutex Then
                CloseHandle(hMutex)
                NtsMutexTrova = True
            Else
                NtsMutexTrova = False
            End If
        Catch ex As Exception
            NtsMutexTrova = False
        End Try
    End Function
    ''' <summary>
    ''' Pins e just long enough to read its address as a 32-bit integer, then frees the pin before
    ''' returning the number.
    ''' </summary>
    Function VarPtr(ByVal e As Object) As Integer
        Dim GC As GCHandle = GCHandle.Alloc(e, GCHandleType.Pinned)
        Dim gc_ptr As IntPtr = GC.AddrOfPinnedObject()
        Dim mem_ptr As Integer = gc_ptr.ToInt32()

        GC.Free()
        VarPtr = mem_ptr
    End Function

#End Region

#Region "LOG BusNetBatch"
    ''' <summary>
    ''' Writes one timestamped line to BusNetBatch_&lt;process id&gt;.log in DirP, so each process
    ''' has its own file. bAccoda True appends and False overwrites. Before Shown sets DirP from the
    ''' profile, the log goes to the local application data folder.
    ''' </summary>
    Public Sub WriteMsgBoxToLog(ByVal strMsg As String, ByVal bAccoda As Boolean)

        Dim strFileOut As String
        Dim sw As IO.StreamWriter
        Dim strID As String

        strID = Process.GetCurrentProcess.Id.ToString

        strFileOut = DirP & "\BusNetBatch_" & strID & ".log"

        sw = New StreamWriter(strFileOut, bAccoda)
        sw.WriteLine(Now.ToString & " " & strMsg)
        sw.Flush()
        sw.Close()
    End Sub
#End Region

#End Region


End Class
