Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.IO
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Windows

Namespace LanviNia
<RunInstaller(True)> Public Class Installer
    Inherits System.Configuration.Install.Installer

    Public Sub New()
        MyBase.New()
    End Sub

    'Installer overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub


    ''' <summary>
    ''' Override the 'Commit' method to allow the installer to proceed 
    ''' </summary>
    ''' <param name="savedState">
    ''' An <see cref="System.Collections.IDictionary"/> used to save information needed to perform a commit, rollback, or uninstall operation.
    ''' </param>
    Public Overrides Sub Commit(savedState As IDictionary)

        MyBase.Commit(savedState)

        Try
            Dim licenseDirectory As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "VALVOBEX\")

            If Not Directory.Exists(licenseDirectory) Then
                Directory.CreateDirectory(licenseDirectory)
            End If

            Dim directoryInfo = New DirectoryInfo(licenseDirectory)

            Dim directorySecurity = directoryInfo.GetAccessControl()
            directorySecurity.AddAccessRule(New FileSystemAccessRule(New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing), FileSystemRights.FullControl, InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, PropagationFlags.NoPropagateInherit, AccessControlType.Allow))
            directoryInfo.SetAccessControl(directorySecurity)

            Dim files As String() = Directory.GetFiles(licenseDirectory, "*.key", SearchOption.AllDirectories)

            For Each keyFile As String In files
                Try
                    Dim fileSecurity As FileSecurity = File.GetAccessControl(keyFile)
                    fileSecurity.AddAccessRule(New FileSystemAccessRule(New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing), FileSystemRights.FullControl, AccessControlType.Allow))
                    File.SetAccessControl(keyFile, fileSecurity)
                Catch ex As Exception
                    MessageBox.Show(ex.Message + vbCrLf + ex.StackTrace)
                End Try
            Next
        Catch ex As Exception
            MessageBox.Show("Impossible d'initialiser le répertoire pour la license.")
        End Try

    End Sub

End Class
End Namespace
