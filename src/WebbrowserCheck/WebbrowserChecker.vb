Imports System.Reflection
Imports System.Windows
Imports Microsoft.Win32

Namespace WebbrowserCheck
''' <summary>
''' Writes this program's FEATURE_BROWSER_EMULATION value so the embedded browser matches the
''' installed one. The outer Try means no failure here ever reaches the caller.
''' </summary>
Module WebbrowserChecker

    ' <summary>
    ' Enumerates the supported Browser Emulation versions.
    ' </summary>
    Private Enum BrowserEmulationVersion
        ''' <summary>
        ''' The members are compared by numeric value, not by name. For example, a stored 8888
        ''' counts as higher than a detected IE 8's 8000.
        ''' </summary>
        Version0 = 0 ' unset; use IE8 Standards or IE5 <!DOCTYPE... case      
        Version7 = 7000
        Version8 = 8000
        Version8Standards = 8888 ' use highest available on system      
        Version9 = 9000
        Version9Standards = 9999
        Version10 = 10000
        Version10Standards = 10001
        Version11 = 11000
        Version11Edge = 11001
    End Enum

    Sub DoWebbrowserCheck(ByVal ExecutableName As String, ByVal IsProduction As Boolean)
        Try
            ' The registry value name is the file name alone. For example, ExecutableName "App"
            ' gives "App.exe".
            Dim BrowserKey As String = ExecutableName & ".exe"
            Dim versionStr As String = String.Empty
            Dim internetExplorerKey As String = "Software\Microsoft\Internet Explorer"
            Const InternetExplorerRootKey As String = "Software\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION\"
            ' You could also add wow6432Node to the path if you are specifically targeting those machines. 
            Const    InternetExplorerRootKeyx64 As String = "Software\WOW6432Node\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION\"

            ' get installed IE version
            If My.Computer.Registry.LocalMachine.OpenSubKey(internetExplorerKey).GetValue("svcVersion") IsNot Nothing Then
                ' svcVersion is preferred over Version. If the key is missing, OpenSubKey returns
                ' Nothing and the outer Try skips everything. If the value is not a string,
                ' TryCast gives Nothing, which equals "" in VB, so the check below is skipped.
                versionStr = TryCast(My.Computer.Registry.LocalMachine.OpenSubKey(internetExplorerKey).GetValue("svcVersion"), String)
            ElseIf My.Computer.Registry.LocalMachine.OpenSubKey(internetExplorerKey).GetValue("Version") IsNot Nothing Then
                versionStr = TryCast(My.Computer.Registry.LocalMachine.OpenSubKey(internetExplorerKey).GetValue("Version"), String)
            End If


            If versionStr <> "" Then
                ' Set the desired browser version using the major number of the detected version.
                Dim EmulationCode As BrowserEmulationVersion = BrowserEmulationVersion.Version0
                Dim currentEmulationCode As BrowserEmulationVersion = BrowserEmulationVersion.Version0
                ' The major version is the text before the first dot. For example, "11.0.9600"
                ' gives an index of 2, so the major version is "11". With no dot, or a dot first,
                ' EmulationCode stays Version0 and nothing is written.
                Dim dotIndex As Integer = versionStr.IndexOf(".")
                If dotIndex > 0 Then
                    ' A non-numeric prefix makes CInt throw, and the outer Try ends the whole
                    ' check. A major version below 8 matches no case and leaves Version0.
                    Select Case CInt(versionStr.Substring(0, dotIndex))
                        ' Every major version of 11 or higher maps to 11000. The Standards and
                        ' Edge members are never chosen here.
                        Case >= 11
                            EmulationCode = BrowserEmulationVersion.Version11
                        Case 10
                            EmulationCode = BrowserEmulationVersion.Version10
                        Case 9
                            EmulationCode = BrowserEmulationVersion.Version9
                        Case 8
                            EmulationCode = BrowserEmulationVersion.Version8
                    End Select
                End If

                If EmulationCode <> BrowserEmulationVersion.[Version0] Then
                    ' open the registry key for write access
                    ' Note: If you get an exception here regarding failed security or unauthorized access, be sure you have set your application to run "As Administrator" in the Security tab of its Properties page.
                    ' Note: If you are targeting an x64 machine, be sure your Platform Target is set to "x64" in the Build tab of the Properties with "Any CPU" or "x64" as the Active Solution Platform.

                    ' check the (default) Current User key
                    ' it will affect only the logged in user, and is not admin-sensitive
                    ' This is the same as regedit: User === HKEY_CURRENT_USER
                    Try
                        ' An existing current-user value wins, and the local-machine value is only
                        ' read when this one is absent or zero. A missing key throws on the
                        ' Nothing result and leaves Version0.
                        If My.Computer.Registry.CurrentUser.OpenSubKey(InternetExplorerRootKey).GetValue(BrowserKey) IsNot Nothing Then
                            currentEmulationCode = CType(My.Computer.Registry.CurrentUser.OpenSubKey(InternetExplorerRootKey).GetValue(BrowserKey), BrowserEmulationVersion)
                        End If
                    Catch e As UnauthorizedAccessException
                    Catch e As Security.SecurityException
                    Catch e As Exception
                        ' swallow; we'll add the key when we write it back out, below.
                    End Try
                    If currentEmulationCode = BrowserEmulationVersion.Version0 Then
                        ' check that the Local_Machine has a key (set by admin); will affect any user on this machine
                        ' This is the same as regedit: This Machine === HKEY_LOCAL_MACHINE
                        Try
                            If My.Computer.Registry.LocalMachine.OpenSubKey(InternetExplorerRootKey).GetValue(BrowserKey) IsNot Nothing Then
                                currentEmulationCode = CType(My.Computer.Registry.LocalMachine.OpenSubKey(InternetExplorerRootKey).GetValue(BrowserKey), BrowserEmulationVersion)
                            End If
                        Catch e As UnauthorizedAccessException
                        Catch e As Security.SecurityException
                        Catch e As Exception
                            ' Swallow; we'll add the key when we write it back out, below.
                        End Try
                    End If

                    ' Only write the correct emulation level if we found that the current setting is less than we pass in, 
                    ' ...So, if there is already a setting, only write a _higher_ setting.
                    If currentEmulationCode < EmulationCode Then
                        ' The write only runs when the stored value is lower, compared
                        ' numerically. A stored 10000 with IE 11 detected gets 11000 written. A
                        ' stored 11001 or 11000 is left alone.
                        Dim reg As Microsoft.Win32.RegistryKey = Nothing
                        Try
                            ' try to set the Current User key (note: we wouldn't have to check first; just presenting an easy way to do both checks.)
                            reg = My.Computer.Registry.CurrentUser.CreateSubKey(InternetExplorerRootKey)
                            If reg IsNot Nothing Then
                                ' The value is written as an Integer so it is stored as a DWORD,
                                ' which the read above casts back to the enum.
                                reg.SetValue(BrowserKey, CType(EmulationCode, Integer))
                            End If
                        Catch e As UnauthorizedAccessException
                        Catch e As Security.SecurityException
                        Catch e As Exception
                            ' We tried; this sub key may be blocked by admin group policy, but there is still the chance we can set the next.
                            ' The failure will throw on the desired setting; won't be hidden by the group policy, hopefully.
                        End Try

                        ' Each write has its own Try, so a refused current-user write still lets
                        ' the local-machine writes run.
                        Try
                            ' try to set the Local Machine key (note: we wouldn't have to check first; just presenting an easy way to do both checks.)
                            reg = My.Computer.Registry.LocalMachine.CreateSubKey(InternetExplorerRootKey)
                            If reg IsNot Nothing Then
                                ' W8 will throw an access exception here if your application is not running as an administrator via the manifest.
                                reg.SetValue(BrowserKey, CType(EmulationCode, Integer))
                            End If
                        Catch e As UnauthorizedAccessException
                        Catch e As Security.SecurityException
                        Catch e As Exception
                            ' We tried; this sub key may be blocked by admin group policy.
                            ' The failure will throw on the desired setting; won't be hidden by the group policy, hopefully.
                        End Try

                        ' If we are on the x64 platform, take the same actions with the x64 registry.
                        ' Note: If you are targeting an x64 machine, be sure your Platform Target is set to "x64" in the Properties | Build | General with "Any CPU" or "x64" as the Active Solution Platform.
                        If Environment.Is64BitOperatingSystem Then
                            ' The WOW6432Node path is only written on a 64-bit OS, in addition to
                            ' the normal path.
                            Try
                                ' try to set the Local Machine key (note: we wouldn't have to check first; just presenting an easy way to do both checks.)
                                reg = My.Computer.Registry.LocalMachine.CreateSubKey(InternetExplorerRootKeyx64)
                                If reg IsNot Nothing Then
                                    ' W8 will throw an access exception here if your application is not running as an administrator via the manifest.
                                    reg.SetValue(BrowserKey, CType(EmulationCode, Integer))
                                End If
                            Catch e As UnauthorizedAccessException
                            Catch e As Security.SecurityException
                            Catch e As Exception
                                ' We tried; this sub key may be blocked by admin group policy.
                                ' The failure will throw on the desired setting; won't be hidden by the group policy, hopefully.
                            End Try
                        End If

                        ' Set the dev key if the application is not compiled as .Net 4, so the app appears the same in dev as production.
                        ' We verify the current setting above when I say this.
                        If Not IsProduction Then
                            ' From here on, BrowserKey names the .vshost.exe entry. Its existing
                            ' value is never read, so it is overwritten whenever the .exe value
                            ' needed raising.
                            BrowserKey = ExecutableName & ".vshost.exe"
                            Try
                                ' try to set the Current User key (note: we wouldn't have to check first; just presenting an easy way to do both checks.)
                                reg = My.Computer.Registry.CurrentUser.CreateSubKey(InternetExplorerRootKey)
                                If reg IsNot Nothing Then
                                    reg.SetValue(BrowserKey, CType(EmulationCode, Integer))
                                End If
                            Catch e As UnauthorizedAccessException
                            Catch e As Security.SecurityException
                            Catch e As Exception
                                ' We tried; this sub key may be blocked by admin group policy, but there is still the chance we can set the next.
                                ' The failure will throw on the desired setting; won't be hidden by the group policy, hopefully.
                            End Try

                            Try
                                ' try to set the Local Machine key (note: we wouldn't have to check first; just presenting an easy way to do both checks.)
                                reg = My.Computer.Registry.LocalMachine.CreateSubKey(InternetExplorerRootKey)
                                If reg IsNot Nothing Then
                                    ' W8 will throw an access exception here if your application is not running as an administrator via the manifest.
                                    reg.SetValue(BrowserKey, CType(EmulationCode, Integer))
                                End If
                            Catch e As UnauthorizedAccessException
                            Catch e As Security.SecurityException
                            Catch e As Exception
                                ' We tried; this sub key may be blocked by admin group policy.
                                ' The failure will throw on the desired setting; won't be hidden by the group policy, hopefully.
                            End Try

                            ' If we are on the x64 platform, take the same actions with the x64 registry.
                            ' Note: If you are targeting an x64 machine, be sure your Platform Target is set to "x64" in the Properties | Build | General with "Any CPU" or "x64" as the Active Solution Platform.
                            If Environment.Is64BitOperatingSystem Then
                                Try
                                    ' try to set the Local Machine key (note: we wouldn't have to check first; just presenting an easy way to do both checks.)
                                    reg = My.Computer.Registry.LocalMachine.CreateSubKey(InternetExplorerRootKeyx64)
                                    If reg IsNot Nothing Then
                                        ' W8 will throw an access exception here if your application is not running as an administrator via the manifest.
                                        reg.SetValue(BrowserKey, CType(EmulationCode, Integer))
                                    End If
                                Catch e As UnauthorizedAccessException
                                Catch e As Security.SecurityException
                                Catch e As Exception
                                    ' We tried; this sub key may be blocked by admin group policy.
                                    ' The failure will throw on the desired setting; won't be hidden by the group policy, hopefully.
                                End Try
                            End If
                        End If


                    End If

                End If

            End If
        Catch ex As Exception
        End Try
    End Sub

End Module
End Namespace
