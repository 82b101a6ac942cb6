Namespace Forms.Controls
    <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
    Partial Class ListView
        Inherits System.Windows.Forms.ListView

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

        Private components As System.ComponentModel.IContainer

        <System.Diagnostics.DebuggerStepThrough()> _
        Private Sub InitializeComponent()
            Me.components = New System.ComponentModel.Container()
            Me.tmrItemHover = New System.Windows.Forms.Timer(Me.components)
            Me.SuspendLayout()
            '
            'tmrItemHover
            '
            Me.tmrItemHover.Interval = 400
            Me.ResumeLayout(False)

        End Sub

        ''' <summary>
        ''' Used to fire the ItemHover event after the mouse rests over the control
        ''' </summary>
        Friend WithEvents tmrItemHover As System.Windows.Forms.Timer

    End Class
End Namespace
