<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmStart
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmStart))
        Me.Msg = New System.Windows.Forms.TextBox()
        Me.btnTest1 = New System.Windows.Forms.Button()
        Me.btnTest2 = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Msg
        '
        Me.Msg.Location = New System.Drawing.Point(51, 37)
        Me.Msg.Multiline = True
        Me.Msg.Name = "Msg"
        Me.Msg.Size = New System.Drawing.Size(394, 175)
        Me.Msg.TabIndex = 0
        '
        'btnTest1
        '
        Me.btnTest1.Location = New System.Drawing.Point(51, 248)
        Me.btnTest1.Name = "btnTest1"
        Me.btnTest1.Size = New System.Drawing.Size(79, 23)
        Me.btnTest1.TabIndex = 1
        Me.btnTest1.Text = "Test 1"
        Me.btnTest1.UseVisualStyleBackColor = True
        Me.btnTest1.Visible = False
        '
        'btnTest2
        '
        Me.btnTest2.Location = New System.Drawing.Point(169, 248)
        Me.btnTest2.Name = "btnTest2"
        Me.btnTest2.Size = New System.Drawing.Size(79, 23)
        Me.btnTest2.TabIndex = 2
        Me.btnTest2.Text = "Test 2"
        Me.btnTest2.UseVisualStyleBackColor = True
        Me.btnTest2.Visible = False
        '
        'frmStart
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(492, 294)
        Me.Controls.Add(Me.btnTest2)
        Me.Controls.Add(Me.btnTest1)
        Me.Controls.Add(Me.Msg)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmStart"
        Me.Text = "PN Tools"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Msg As TextBox
    Friend WithEvents btnTest1 As Button
    Friend WithEvents btnTest2 As Button
End Class
