Imports System.Runtime.InteropServices
Imports Microsoft.Win32

''' <summary>
''' Registers GalriLia under each supported file type's "Open with" menu
''' (HKCU\Software\Classes\...), so the user can pick the program from any
''' Windows Explorer — and once chosen, Windows remembers the choice.
'''
''' This deliberately does NOT set a file type's default program; the types
''' stay untouched so other apps can be associated with them instead.
''' </summary>
Public Module FileAssociation

    ''' <summary>
    ''' The file types under whose "Open with" menu the program is registered.
    ''' </summary>
    Public ReadOnly Extensions As String() = {".zw1", ".elk", ".elp", ".els"}

    ' old per-type OpenWithProgids registration helper (removed by the cleanup)
    Private Const OldProgId As String = "GalriLia.Project"

    Private Const ClassesKey As String = "Software\Classes"

    ' notifies the shell of the change
    <DllImport("shell32.dll")> _
    Private Sub SHChangeNotify(wEventId As Integer, uFlags As Integer, _
            dwItem1 As IntPtr, dwItem2 As IntPtr)
    End Sub

    ''' <summary>File name of the running executable. Applications are registered
    ''' under HKCU\Software\Classes\Applications\##exe##\... — one key per executable
    ''' name. Its SupportedTypes subkey (values = file types) lists the types it
    ''' opens, and each type's OpenWithList subkey (name = exe) adds it to the
    ''' "Open with" menu.</summary>
    Private ReadOnly Property ExeName() As String
        Get
            Return IO.Path.GetFileName(Application.ExecutablePath)
        End Get
    End Property

    ''' <summary>The exact text registered in shell\open\command.</summary>
    Private ReadOnly Property OpenCommand() As String
        Get
            ' Both parts are quoted so paths with spaces survive. Example: C:\My
            ' Apps\GalriLia.exe gives "C:\My Apps\GalriLia.exe" "%1".
            Return Chr(34) & Application.ExecutablePath & Chr(34) & " " & Chr(34) & "%1" & Chr(34)
        End Get
    End Property

    ' HKCU path of the application key (unquoted: subkeys are built with "\")
    Private ReadOnly Property AppKey() As String
        Get
            ' One key per executable name. A renamed executable gets a separate key, and
            ' Unregister removes only the key of the current name.
            Return ClassesKey & "\Applications\" & ExeName
        End Get
    End Property

    ''' <summary>True if GalriLia is already registered through the new mechanism
    ''' (in this exact location with a command aimed at this file, and under the
    ''' OpenWithList of every supported extension). Checks HKCU only: the scheme
    ''' never writes to HKLM, so anything that existed there already before belongs
    ''' to the administrator and is not touched.</summary>
    Public Function IsRegistered() As Boolean
        Try
            Using cmd As RegistryKey = Registry.CurrentUser.OpenSubKey(AppKey & "\shell\open\command")
                If cmd Is Nothing Then Return False
                ' Paths are compared case-insensitively. A command aimed at any other path
                ' means the program moved, and RefreshIfMoved then re-registers.
                If Not String.Equals(TryCast(cmd.GetValue(""), String), OpenCommand, _
                        StringComparison.OrdinalIgnoreCase) Then Return False
            End Using
            For Each ext As String In Extensions
                Using ent As RegistryKey = Registry.CurrentUser.OpenSubKey( _
                        ClassesKey & "\" & ext & "\OpenWithList\" & ExeName)
                    If ent Is Nothing Then Return False
                End Using
            Next
            Return True
        Catch ex As Exception
            AppLog.WriteError("File association check", ex)
            ' Any error reads as not registered, which makes RefreshIfMoved attempt a
            ' re-registration.
            Return False
        End Try
    End Function

    ''' <summary>True if GalriLia appears in the user's registry at all (the
    ''' application key of the new scheme or the old ProgId key). This is a WHETHER
    ''' check only — it does not look at which executable the entries point to.</summary>
    Private Function IsRegisteredAnywhere() As Boolean
        Try
            Using app As RegistryKey = Registry.CurrentUser.OpenSubKey(AppKey)
                If app IsNot Nothing Then Return True
            End Using
            Using progid As RegistryKey = Registry.CurrentUser.OpenSubKey( _
                    ClassesKey & "\" & OldProgId)
                Return progid IsNot Nothing
            End Using
        Catch
            ' Here an error reads as not registered anywhere, so RefreshIfMoved does nothing.
            Return False
        End Try
    End Function

    ''' <summary>Registers GalriLia in the new mechanism and removes what the old
    ''' mechanism left (see RemoveOldProgId). Returns True on success.</summary>
    Public Function Register() As Boolean
        Try
            Dim appPath As String = Application.ExecutablePath
            ' Runs first. Its cleanup may delete a type key, which the loop below then
            ' recreates with the machine values restored.
            RemoveOldProgId()

            Using app As RegistryKey = Registry.CurrentUser.CreateSubKey(AppKey)
                app.SetValue("FriendlyAppName", "GalriLia")
                Using iconKey As RegistryKey = app.CreateSubKey("DefaultIcon")
                    ' Icon index 0 is the first icon in the executable.
                    iconKey.SetValue("", Chr(34) & appPath & Chr(34) & ",0")
                End Using
                Using cmd As RegistryKey = app.CreateSubKey("shell\open\command")
                    cmd.SetValue("", OpenCommand)
                End Using
                Using st As RegistryKey = app.CreateSubKey("SupportedTypes")
                    For Each ext As String In Extensions
                        ' Only the value names matter; the data is left empty.
                        st.SetValue(ext, "")
                    Next
                End Using
            End Using

            For Each ext As String In Extensions
                ' Logged before the user key is created or changed, so the log shows the state
                ' that existed before registration.
                LogDefault(ext)
                Using cur As RegistryKey = Registry.CurrentUser.CreateSubKey(ClassesKey & "\" & ext)
                    ' This must run on the freshly created user key before anything else
                    ' relies on it. A user key under Software\Classes takes precedence in the
                    ' merged HKCR view, so it could otherwise mask the HKLM settings.
                    KeepMachineValues(ext, cur)
                    ' Only the existence of this key matters, which is what IsRegistered
                    ' checks, so the handle is closed at once.
                    cur.CreateSubKey("OpenWithList\" & ExeName).Dispose()
                End Using
            Next
            NotifyShell()
            AppLog.Write("File association: GalriLia added to 'Open with' of {0} ({1})", _
                String.Join(", ", Extensions), appPath)
            Return True
        Catch ex As Exception
            AppLog.WriteError("File association", ex)
            Return False
        End Try
    End Function

    ''' <summary>Removes GalriLia from the 'Open with' of all supported types in all
    ''' mechanisms: the new scheme (the OpenWithList entries and the application key)
    ''' and the old one (see RemoveOldProgId). Returns True on success.</summary>
    Public Function Unregister() As Boolean
        Try
            RemoveOldProgId()
            For Each ext As String In Extensions
                Using extKey As RegistryKey = Registry.CurrentUser.OpenSubKey(ClassesKey & "\" & ext, True)
                    If extKey IsNot Nothing Then
                        Using owl As RegistryKey = extKey.OpenSubKey("OpenWithList", True)
                            If owl IsNot Nothing Then owl.DeleteSubKeyTree(ExeName, False)
                        End Using
                        ' Must run before CleanExtensionKey. A leftover empty OpenWithList
                        ' subkey would make OnlyMachineCopies return False and keep the type
                        ' key.
                        DeleteIfEmpty(extKey, "OpenWithList")
                    End If
                End Using
                CleanExtensionKey(ext)
            Next
            ' With False, a missing key raises no error, so removing a never-registered
            ' program still succeeds.
            Registry.CurrentUser.DeleteSubKeyTree(AppKey, False)
            NotifyShell()
            AppLog.Write("File association: GalriLia removed from 'Open with'")
            Return True
        Catch ex As Exception
            AppLog.WriteError("File association (remove)", ex)
            Return False
        End Try
    End Function

    ''' <summary>Quietly renews the registration if the program is registered in some
    ''' form and either the old ProgId key still exists (first version after the
    ''' change of mechanism) or the current registration does not point to this
    ''' executable (the program has been moved).</summary>
    Public Sub RefreshIfMoved()
        ' Never registers on its own. Without an earlier registration in either scheme,
        ' nothing is written.
        If IsRegisteredAnywhere() Then
            Dim oldVersion As Boolean
            Using progid As RegistryKey = Registry.CurrentUser.OpenSubKey(ClassesKey & "\" & OldProgId)
                oldVersion = progid IsNot Nothing
            End Using
            ' When the old ProgId key exists, IsRegistered is not evaluated at all.
            If oldVersion OrElse Not IsRegistered() Then
                AppLog.Write("File association: registration renewed ({0})", _
                    If(oldVersion, "first version", "program moved"))
                ' The result is not used here; Register logs its own failures.
                Register()
            End If
        End If
    End Sub

    ''' <summary>Removes the traces of the OLD mechanism — the OpenWithProgids values
    ''' (GalriLia.Project) under each supported type and the GalriLia.Project
    ''' ProgId key in HKCU.</summary>
    Private Sub RemoveOldProgId()
        For Each ext As String In Extensions
            Using extKey As RegistryKey = Registry.CurrentUser.OpenSubKey(ClassesKey & "\" & ext, True)
                If extKey Is Nothing Then Continue For
                ' old mechanism: OpenWithProgids value
                Using owp As RegistryKey = extKey.OpenSubKey("OpenWithProgids", True)
                    If owp IsNot Nothing AndAlso _
                            Array.IndexOf(owp.GetValueNames(), OldProgId) >= 0 Then _
                        owp.DeleteValue(OldProgId, False)
                End Using
                ' Same order as in Unregister: empty subkeys go first so the type key can be
                ' judged and removed below.
                DeleteIfEmpty(extKey, "OpenWithProgids")
            End Using
            ' clean nothing more than what was ours: a HKCU type key containing
            ' only what was copied up from HKLM is removed entirely
            CleanExtensionKey(ext)
        Next
        Registry.CurrentUser.DeleteSubKeyTree(ClassesKey & "\" & OldProgId, False)
    End Sub

    ''' <summary>Removes a subkey that carries no information (no subkeys and nothing
    ''' but an empty default value) — to keep the registry clean. Keys not empty are
    ''' left alone.</summary>
    Private Sub DeleteIfEmpty(parent As RegistryKey, name As String)
        Dim empty As Boolean
        Using sub1 As RegistryKey = parent.OpenSubKey(name)
            If sub1 Is Nothing Then Return
            ' Empty means no subkeys and at most an empty default value. A key with any named
            ' value is not empty.
            empty = sub1.SubKeyCount = 0 AndAlso _
                Array.TrueForAll(sub1.GetValueNames(), _
                    Function(n As String) n = "" AndAlso String.IsNullOrEmpty( _
                        Convert.ToString(sub1.GetValue(""))))
        End Using
        If empty Then parent.DeleteSubKey(name, False)
    End Sub

    ''' <summary>Deletes the user's key of a file type if it holds nothing but copies
    ''' of the machine-wide values, so no leftover copy of HKLM lingers in HKCU. Keys
    ''' holding anything of the user's own (default program, other entries etc.) are
    ''' left alone.</summary>
    Private Sub CleanExtensionKey(ext As String)
        ' DeleteSubKey rather than DeleteSubKeyTree is enough, because OnlyMachineCopies
        ' already requires zero subkeys.
        If OnlyMachineCopies(ext) Then _
            Registry.CurrentUser.DeleteSubKey(ClassesKey & "\" & ext, False)
    End Sub

    ''' <summary>Copies into the user's key of a file type the machine-wide values
    ''' (HKLM) that the user's key lacks, or whose default value there is empty, so
    ''' that creating the user's key does not hide the machine-wide settings.</summary>
    Private Sub KeepMachineValues(ext As String, userKey As RegistryKey)
        Using mach As RegistryKey = _
                Registry.LocalMachine.OpenSubKey(ClassesKey & "\" & ext)
            If mach Is Nothing Then Return
            For Each name As String In mach.GetValueNames()
                ' DoNotExpandEnvironmentNames: the values are copied as stored,
                ' with %VAR% references left unexpanded.
                Dim userValue As Object = userKey.GetValue(name, Nothing,
                    RegistryValueOptions.DoNotExpandEnvironmentNames)
                ' A user value counts as set unless it is the default value and empty. An
                ' empty default would hide the machine-wide default program, so it is
                ' overwritten. Every other existing user value is kept.
                If userValue IsNot Nothing AndAlso
                        (name <> "" OrElse _
                         Not String.IsNullOrEmpty(Convert.ToString(userValue))) Then _
                    Continue For
                Dim machineValue As Object = mach.GetValue(name, Nothing,
                    RegistryValueOptions.DoNotExpandEnvironmentNames)
                If machineValue IsNot Nothing Then
                    ' The machine value's kind is kept, so an expandable string stays
                    ' expandable. Together with DoNotExpandEnvironmentNames, the copy matches
                    ' HKLM byte for byte in text.
                    userKey.SetValue(name, machineValue, mach.GetValueKind(name))
                    AppLog.Write("File association: {0} keeps '{1}' = {2} of the machine-wide file type",
                        ext, If(name = "", "(default)", name), machineValue)
                End If
            Next
        End Using
    End Sub

    ''' <summary>True if the user's key of the extension exists, has no subkeys and
    ''' holds no value that is not merely a copy of the machine-wide one — i.e.
    ''' nothing the user set or added themselves.</summary>
    Private Function OnlyMachineCopies(ext As String) As Boolean
        Using userKey As RegistryKey = Registry.CurrentUser.OpenSubKey(ClassesKey & "\" & ext)
            ' Any subkey, such as another program's OpenWithList entry, means the key holds
            ' more than copies, so it is kept.
            If userKey Is Nothing OrElse userKey.SubKeyCount > 0 Then Return False
            ' When HKLM has no such key, mach is Nothing and any non-empty user value makes
            ' this return False.
            Using mach As RegistryKey = Registry.LocalMachine.OpenSubKey(ClassesKey & "\" & ext)
                For Each name As String In userKey.GetValueNames()
                    Dim userValue As String = Convert.ToString(userKey.GetValue(name, Nothing,
                        RegistryValueOptions.DoNotExpandEnvironmentNames))
                    ' An empty default value carries no information and is skipped, so it
                    ' never keeps the key alive.
                    If name <> "" OrElse Not String.IsNullOrEmpty(userValue) Then
                        Dim machineValue As Object = If(mach Is Nothing, Nothing,
                            mach.GetValue(name, Nothing,
                                RegistryValueOptions.DoNotExpandEnvironmentNames))
                        ' Only the string forms are compared, not the value kinds. A user
                        ' value that equals the machine one as text counts as a copy.
                        If machineValue Is Nothing OrElse
                                Not String.Equals(userValue, Convert.ToString(machineValue), _
                                    StringComparison.Ordinal) Then _
                            Return False
                    End If
                Next
            End Using
        End Using
        Return True
    End Function

    ''' <summary>Logs the current file type, default program, user selection and
    ''' default shell command into the log — for diagnosing the file associations of
    ''' various systems ("why does X behave the way it does").</summary>
    Private Sub LogDefault(ext As String)
        Try
            ' what is the default program for this type (HKCR)
            Dim progId As String = Nothing
            ' HKCR is the merged view, so the file type found may come from HKCU or HKLM.
            Using typeKey As RegistryKey = Registry.ClassesRoot.OpenSubKey(ext)
                If typeKey IsNot Nothing Then _
                    progId = Convert.ToString(typeKey.GetValue(""))
            End Using
            ' what program is chosen in the user's settings (HKCU)
            Dim userProgId As String = Nothing
            Using choice As RegistryKey = Registry.CurrentUser.OpenSubKey(
                    "Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\" & ext & "\UserChoice")
                If choice IsNot Nothing Then _
                    userProgId = Convert.ToString(choice.GetValue("ProgId"))
            End Using
            ' the default shell command of the default program
            Dim command As String = Nothing
            If Not String.IsNullOrEmpty(progId) Then
                Using shellKey As RegistryKey = _
                        Registry.ClassesRoot.OpenSubKey(progId & "\shell")
                    If shellKey IsNot Nothing Then
                        Dim verb As String = Convert.ToString(shellKey.GetValue(""))
                        ' Verb choice: the shell key's default value, otherwise "open" if
                        ' present, otherwise the first verb. With no verbs, no command is
                        ' logged.
                        If String.IsNullOrEmpty(verb) Then _
                            verb = If(shellKey.GetSubKeyNames().Contains("open",
                                    StringComparer.OrdinalIgnoreCase),
                                "open", shellKey.GetSubKeyNames().FirstOrDefault())
                        If verb IsNot Nothing Then
                            Using cmd As RegistryKey = _
                                    shellKey.OpenSubKey(verb & "\command")
                                If cmd IsNot Nothing Then _
                                    command = verb & ": " & _
                                        Convert.ToString(cmd.GetValue(""))
                            End Using
                        End If
                    End If
                End Using
            End If

            AppLog.Write("File association: {0} file type '{1}', user choice '{2}', " & _
                "command '{3}'", ext, progId, userProgId, command)
        Catch ex As Exception
            AppLog.WriteError("File association (log " & ext & ")", ex)
        End Try
    End Sub

    ''' <summary>Tells the shell that the file associations have changed, so Explorer
    ''' updates them immediately without needing a restart.</summary>
    Private Sub NotifyShell()
        ' For SHCNE_ASSOCCHANGED, both item pointers are passed as zero.
        Const SHCNE_ASSOCCHANGED As Integer = &H8000000
        Const SHCNF_IDLIST As Integer = 0
        Try
            SHChangeNotify(SHCNE_ASSOCCHANGED, SHCNF_IDLIST, IntPtr.Zero, IntPtr.Zero)
        Catch ex As Exception
            AppLog.WriteError("SHChangeNotify", ex)
        End Try
    End Sub

End Module
