' On load, the form confirms that the system's msi.dll reports version 4.5 or later, then writes
' an embedded setup executable into the temp folder and runs it silently with fixed install
' arguments. It waits for that process to exit, deletes the extracted file and closes the
' application. The temp folder path is shared by loading, launching and cleanup, so the file must
' be written before it is launched and deleted only after the launched process has exited.
Imports System
Imports System.Windows.Forms
Imports System.IO
Imports System.Reflection
Imports System.Resources


Public Class Form1

    ''' <summary>
    ''' GetTempPath returns a path ending in a separator, so plain concatenation with the file name
    ''' forms a valid path.
    ''' </summary>
    Dim tempPath As String = System.IO.Path.GetTempPath

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try
            'Check to make sure the windows Installer is installed.

            If Not IsWindowsInstaller45Installed() Then
                Dim rslt As MsgBoxResult = MsgBox("SQL Express 2008 R2 requires Windows Installer 4.5 or later." & vbCrLf & vbCrLf & _
                                     "Click ""Yes"" to go to Microsoft's website and download the correct version of Windows " & _
                                     "Installer 4.5 for your system then re-run this installer.",
                                    MsgBoxStyle.Critical Or MsgBoxStyle.YesNo, "Windows Installer 4.5 missing")

                ' End terminates the application here, so nothing is extracted or run when the
                ' version check fails.
                If rslt = MsgBoxResult.Yes Then Process.Start("http://www.microsoft.com/en-us/download/details.aspx?id=8483")
                End

            End If

            MsgBox("This is a custom installer for SQL Express 2008 R2 (64 bit)." & vbCrLf & _
                    vbCrLf & _
                    "You should see a series of boxes pop with progress " & _
                    "bars during the installation AFTER the file extraction." & _
                    vbCrLf & vbCrLf & _
                    "If you don't, your system is probably waiting for a reboot to complete updates " & _
                    "or something similar.", _
                    MsgBoxStyle.Information, "Custom SQL Express Installer")

            ' WriteAllBytes overwrites any existing file of the same name left over from an
            ' earlier run.
            File.WriteAllBytes(tempPath & "SQLEXPR_x64_ENU.exe", My.Resources.SQLEXPR_x64_ENU)

            sExecuteInstaller()


        Catch ex As Exception
            MsgBox(ex.Message)

        Finally

            'Delete out the temp file

            If File.Exists(tempPath & "SQLEXPR_x64_ENU.exe") Then File.Delete(tempPath & "SQLEXPR_x64_ENU.exe")

            ' This message and the End below run after both success and failure, so the completion
            ' notice appears even when an error was shown.
            MsgBox("SQL Express 2008 R2 (64 bit) installation has completed." & vbCrLf & vbCrLf & _
                    "If you did not see a series of boxes pop with progress " & _
                    "bars during the installation, please reboot and re-run the " & _
                    "installtion." & vbCrLf & vbCrLf & _
                    "If you did, your system needs to reboot to complete the SQL installation." & vbCrLf & vbCrLf & _
                    "Please reboot at your earliest convenience.", _
                    MsgBoxStyle.Information, "Custom SQL Express Installation finished")


            End

        End Try

    End Sub

    Function IsWindowsInstaller45Installed() As Boolean

        Dim instFile As String = Path.Combine(Environment.SystemDirectory, "msi.dll")
        Dim versionInfo As FileVersionInfo

        Try
            ' Only a missing file is treated as "not installed"; any other exception propagates to
            ' the Catch in Form1_Load.
            versionInfo = FileVersionInfo.GetVersionInfo(instFile)

        Catch x As FileNotFoundException
            Return False
        End Try

        ' The check combines major and minor parts: 4.5 and 5.0 pass, while 4.4 fails.
        Return ((versionInfo.FileMajorPart > 4) OrElse _
            (versionInfo.FileMajorPart = 4 AndAlso versionInfo.FileMinorPart >= 5))
    End Function

    Private Sub sExecuteInstaller()

        Try

            Dim procstart As New Process
            With procstart
                .StartInfo.FileName = tempPath & "SQLEXPR_x64_ENU.exe"
                .StartInfo.Arguments = "/QS /ACTION=Install /FEATURES=SQL /INSTANCENAME=SQLEXPRESS " & _
                                       "/INSTANCEID=SQLEXPRESS /ENABLERANU=1 " & _
                                       "/SQLSVCACCOUNT=""NT Authority\Network Service"" " & _
                                       "/AddCurrentUserAsSqlAdmin"

                .StartInfo.WindowStyle = ProcessWindowStyle.Normal
                .Start()
                ' Blocking until the setup exits is required, because the Finally block in
                ' Form1_Load deletes the executable immediately afterwards.
                .WaitForExit()

            End With


        Catch ex As Exception
            ' The error is shown but not rethrown, so loading continues into cleanup and the
            ' completion message.
            MsgBox(ex.Message)
        End Try


    End Sub

End Class
