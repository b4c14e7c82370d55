' Designer-side partial of a Windows form that declares its buttons, list box and labels, holds
' state such as a public cancel flag, countdown counters, a loaded flag, backup settings and a zip
' event source, and disposes the component container when the form is torn down.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmToolbox
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents cmdDataFolder1Clear As System.Windows.Forms.Button
    Friend WithEvents cmdFileFolder2Clear As System.Windows.Forms.Button
    Friend WithEvents cmdFileFolder1Clear As System.Windows.Forms.Button
    Friend WithEvents lstLoggedIn As System.Windows.Forms.ListBox
    Friend WithEvents lblLoggedIn As System.Windows.Forms.Label
    Friend WithEvents cmdRefreshLoggedIn As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cmdHotFix As System.Windows.Forms.Button
    Friend WithEvents cmdWinSchdTaskAdd As System.Windows.Forms.Button

    Public bCancel As Boolean = False
    Dim sProgressMsg As String = ""
    Dim lCountDown As Long = 5
    Dim lStartCountDown As Long = 10
    Dim bLoaded As Boolean = False
    ''' <summary>
    ''' Declared WithEvents and created with New, so the instance exists when the form is
    ''' constructed and handlers can subscribe to its events.
    ''' </summary>
    Dim WithEvents eZipEvents As New Xceed.Zip.ZipEvents
    Dim dbBackupConfig As BackupConfig
    Dim bCmdLineAuto As Boolean = False

    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes the base Dispose run even if disposing the container throws.
        Try
            ' The container is disposed only on an explicit Dispose call that has a container.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
End Class
