<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.NoCheckAgain = New System.Windows.Forms.Timer(Me.components)
        Me.LoopAll = New System.Windows.Forms.Timer(Me.components)
        Me.FileSystemWatch = New System.IO.FileSystemWatcher
        Me.Restart = New System.Windows.Forms.Timer(Me.components)
        Me.WaitStop = New System.Windows.Forms.Timer(Me.components)
        CType(Me.FileSystemWatch, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'NoCheckAgain
        '
        Me.NoCheckAgain.Interval = 61000
        '
        'LoopAll
        '
        Me.LoopAll.Interval = 5000
        '
        'FileSystemWatch
        '
        Me.FileSystemWatch.EnableRaisingEvents = True
        Me.FileSystemWatch.Filter = "*.ini"
        Me.FileSystemWatch.NotifyFilter = System.IO.NotifyFilters.LastWrite
        Me.FileSystemWatch.SynchronizingObject = Me
        '
        'Restart
        '
        Me.Restart.Interval = 5000
        '
        'WaitStop
        '
        Me.WaitStop.Interval = 2000
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(0, 0)
        Me.ControlBox = False
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "Form1"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
        CType(Me.FileSystemWatch, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents NoCheckAgain As System.Windows.Forms.Timer
    Friend WithEvents LoopAll As System.Windows.Forms.Timer
    Friend WithEvents FileSystemWatch As System.IO.FileSystemWatcher
    Friend WithEvents Restart As System.Windows.Forms.Timer
    Friend WithEvents WaitStop As System.Windows.Forms.Timer

End Class
