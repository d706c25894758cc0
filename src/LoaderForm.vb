' Acts as a hidden launcher: on load the form finds an install folder recorded in the
' local-machine registry, starts BriveriaWSPanel.exe from it, and exits the application.
' WorkFolder reads a PATH value through OpenLocalMachineReg. That helper maps OmniStore paths onto
' the YoStore key with GetRealProductCurrentUserRegPath. When System_OSPlatformIsX64 reports a
' 64-bit system, it redirects SOFTWARE paths into Wow6432Node and then falls back to the plain
' path. Registry failures are swallowed throughout, so a missing key leaves the folder empty
' instead of raising an error.
Imports Microsoft.VisualBasic
Imports Microsoft.Win32
Imports System.IO
Imports System.Globalization

Public Class LoaderForm

    ''' <summary>
    ''' Holds the folder as read or set, without a guaranteed trailing backslash. Empty means not
    ''' found yet, so the getter queries the registry again on each read until a PATH value turns
    ''' up.
    ''' </summary>
    Private strWorkFolder As String = ""

    Private Property WorkFolder() As String
        Get

            If strWorkFolder = "" Then
                Try
                    ' OpenLocalMachineReg returns Nothing for a missing key, and GetValue then
                    ' throws. That exception is swallowed, so the folder stays empty and the
                    ' Wow6432Node path below is tried.
                    Using Key = OpenLocalMachineReg("SOFTWARE\OBSAZA\OmniStore\YoStore")
                        strWorkFolder = Key.GetValue("PATH", "")
                    End Using
                Catch ex As Exception

                End Try

                Try
                    If strWorkFolder = "" Then
                        Using Key = OpenLocalMachineReg("SOFTWARE\Wow6432Node\OBSAZA\OmniStore\YoStore")
                            strWorkFolder = Key.GetValue("PATH", "")
                        End Using
                    End If
                Catch ex As Exception

                End Try

                ' A trailing backslash is added so a file name can be appended directly. An empty
                ' result stays empty rather than becoming a lone backslash.
                If strWorkFolder = "" OrElse strWorkFolder.EndsWith("\") Then
                    Return strWorkFolder
                Else
                    Return strWorkFolder + "\"
                End If
            Else

                If strWorkFolder.EndsWith("\") Then
                    Return strWorkFolder
                Else
                    Return strWorkFolder + "\"
                End If

            End If

        End Get
        Set(ByVal Value As String)
            ' VB concatenates a Nothing string as empty, so setting Nothing stores a single
            ' backslash.
            If Value IsNot Nothing AndAlso Value.EndsWith("\") Then
                strWorkFolder = Value
            Else
                strWorkFolder = Value + "\"
            End If
        End Set
    End Property

    Private OmniStoreRegPath As String = Trim("SOFTWARE\OBSAZA\OmniStore\").ToLower(CultureInfo.InvariantCulture)
    Private YoStoreRegPath As String = OmniStoreRegPath + "yostore"

    Public Function GetRealProductCurrentUserRegPath(ByVal RegPath As String) As String

        ' A path already containing the yostore segment is returned unchanged, in its original
        ' case. Other paths are returned lowercased, and one without the OmniStore segment comes
        ' back only lowercased.
        GetRealProductCurrentUserRegPath = RegPath

        RegPath = RegPath.ToLower(CultureInfo.InvariantCulture)

        If RegPath.IndexOf(OmniStoreRegPath + "yostore") < 0 Then
            If RegPath.IndexOf(YoStoreRegPath) >= 0 Then
                GetRealProductCurrentUserRegPath = (RegPath.Replace(YoStoreRegPath, OmniStoreRegPath + "yostore"))
            Else
                ' Only paths without the YoStore segment get here. The OmniStore key gains a
                ' YoStore child and the result stays lowercase, e.g.
                ' "SOFTWARE\OBSAZA\OmniStore\Cfg" becomes
                ' "software\obsaza\omnistore\yostore\cfg".
                GetRealProductCurrentUserRegPath = (RegPath.Replace(OmniStoreRegPath.Substring(0, OmniStoreRegPath.Length - 1), OmniStoreRegPath + "yostore"))
            End If
        End If

        Return (GetRealProductCurrentUserRegPath)

    End Function

    Public ReadOnly Property System_OSPlatformIsX64() As Boolean
        Get
            Try


                Dim strProgramFilesX86 As String = ""

                Try
                    Using Key = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion", False)
                        ' 64-bit Windows records ProgramFilesDir (x86), so finding it in either
                        ' the native or the Wow6432Node view counts as x64. A missing key makes
                        ' GetValue throw, which is treated as the value being absent.
                        strProgramFilesX86 = Key.GetValue("ProgramFilesDir (x86)", "")
                    End Using
                Catch ex As Exception

                End Try

                If strProgramFilesX86 = "" Then

                    Try
                        Using Key = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion", False)
                            strProgramFilesX86 = Key.GetValue("ProgramFilesDir (x86)", "")
                        End Using
                    Catch ex As Exception

                    End Try

                    If strProgramFilesX86 = "" Then
                        Return (False)
                    Else
                        Return (True)
                    End If

                Else
                    Return (True)
                End If

            Catch ex As Exception
                Return (False)
            End Try
        End Get
    End Property

    Private Function OpenLocalMachineReg(ByVal RegPath As String, Optional ByVal CanWrite As Boolean = False) As Microsoft.Win32.RegistryKey

        'Microsoft Reg 
        RegPath = RegPath.ToUpper(CultureInfo.InvariantCulture)
        ' Keys under OmniStore\Product keep their path, and all others are mapped onto the YoStore
        ' key first.
        If RegPath.StartsWith("SOFTWARE\OBSAZA\OmniStore\Product".ToUpper(CultureInfo.InvariantCulture)) Then

        Else
            RegPath = GetRealProductCurrentUserRegPath(RegPath)
        End If

        'Vista
        ' SOFTWARE\OBSAZA\OmniStore\
        ' SOFTWARE\Wow6432Node\OBSAZA\OmniStore\

        OpenLocalMachineReg = Nothing

        Try
            ' On 64-bit systems, version 6.0 opens the path as given. Other versions redirect
            ' SOFTWARE paths that are not already under Wow6432Node.
            If System_OSPlatformIsX64 Then

                'FOR 64 SYSTEM

                If Environment.OSVersion.Version.Major = 6 And Environment.OSVersion.Version.Minor = 0 Then

                    'FOR VISTA, no Wow6432Node

                    Try
                        OpenLocalMachineReg = Registry.LocalMachine.OpenSubKey(RegPath, CanWrite)


                    Catch ex As Exception
                        OpenLocalMachineReg = Nothing
                    End Try

                    Exit Try

                End If

                If RegPath.StartsWith("SOFTWARE") = False Then
                    Exit Try
                End If

                If RegPath.StartsWith("SOFTWARE\WOW6432NODE\") = True Then

                    Exit Try

                End If

                ' For example, "SOFTWARE\OBSAZA\X" without its first 8 characters is "\OBSAZA\X",
                ' giving "SOFTWARE\WOW6432NODE\OBSAZA\X". A bare "SOFTWARE" is left as is.
                If RegPath = "SOFTWARE" Then

                ElseIf RegPath.Length >= 9 Then
                    RegPath = RegPath.Substring(8)
                    RegPath = "SOFTWARE\WOW6432NODE" + RegPath
                End If

                Try
                    OpenLocalMachineReg = Registry.LocalMachine.OpenSubKey(RegPath, CanWrite)
                Catch ex As Exception
                    OpenLocalMachineReg = Nothing
                End Try
            Else

                OpenLocalMachineReg = Registry.LocalMachine.OpenSubKey(RegPath, CanWrite)

            End If


        Catch ex As Exception

        End Try


        ' If nothing was found, the current path, possibly already rewritten, is opened directly,
        ' then given the Wow6432Node rewrite if it lacks one. This first OpenSubKey sits outside
        ' any Try, so its exceptions reach the caller.
        If OpenLocalMachineReg Is Nothing Then
            OpenLocalMachineReg = Registry.LocalMachine.OpenSubKey(RegPath, CanWrite)
            If OpenLocalMachineReg Is Nothing Then

                If RegPath.StartsWith("SOFTWARE") = False Then
                    Exit Function
                End If

                If RegPath.StartsWith("SOFTWARE\WOW6432NODE\") = True Then

                    Exit Function

                End If

                If RegPath = "SOFTWARE" Then

                ElseIf RegPath.Length >= 9 Then
                    RegPath = RegPath.Substring(8)
                    RegPath = "SOFTWARE\WOW6432NODE" + RegPath
                End If

                Try
                    OpenLocalMachineReg = Registry.LocalMachine.OpenSubKey(RegPath, CanWrite)
                Catch ex As Exception
                    OpenLocalMachineReg = Nothing
                End Try


            End If
        End If

        ' Returns Nothing when no variant exists; callers own the returned key and dispose it with
        ' Using.
        Return (OpenLocalMachineReg)

    End Function

    Private Sub LoaderForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The form only launches the panel and is never shown.
        Me.Visible = False

        'START PANEL


        Dim P As New ProcessStartInfo(WorkFolder + "BriveriaWSPanel.exe")
        With P
            .Arguments = ""
            ' The panel is started by shell execute with the open verb. If WorkFolder is empty,
            ' only the bare file name is passed, and any launch failure is ignored.
            .UseShellExecute = True
            .Verb = "open"
            Try
                Process.Start(P)
            Catch ex As Exception
            End Try
        End With

        ' The application exits right after the launch attempt, whether or not it succeeded.
        Application.Exit()

    End Sub

End Class
