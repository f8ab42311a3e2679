<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class TrechterMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.Button_Start = New System.Windows.Forms.Button()
        Me.Num_Start = New System.Windows.Forms.NumericUpDown()
        Me.Num_End = New System.Windows.Forms.NumericUpDown()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.CheckBox_Horizontalize = New System.Windows.Forms.CheckBox()
        Me.Button_Top = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.CheckBox_PlateNumbers = New System.Windows.Forms.CheckBox()
        Me.Button_Open = New System.Windows.Forms.Button()
        Me.Button_ClearAllTags = New System.Windows.Forms.Button()
        Me.CheckBox_ShowTags = New System.Windows.Forms.CheckBox()
        Me.Button_Slot = New System.Windows.Forms.Button()
        Me.Button_DeleteTags = New System.Windows.Forms.Button()
        Me.Button_Entry = New System.Windows.Forms.Button()
        Me.Button_Join = New System.Windows.Forms.Button()
        Me.Button_Flat = New System.Windows.Forms.Button()
        CType(Me.Num_Start, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Num_End, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Button_Start
        '
        Me.Button_Start.Location = New System.Drawing.Point(14, 286)
        Me.Button_Start.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Button_Start.Name = "Button_Start"
        Me.Button_Start.Size = New System.Drawing.Size(236, 51)
        Me.Button_Start.TabIndex = 0
        Me.Button_Start.Text = "RUNaaaaaaa"
        Me.Button_Start.UseVisualStyleBackColor = True
        '
        'Num_Start
        '
        Me.Num_Start.Location = New System.Drawing.Point(14, 39)
        Me.Num_Start.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Num_Start.Name = "Num_Start"
        Me.Num_Start.Size = New System.Drawing.Size(108, 23)
        Me.Num_Start.TabIndex = 2
        Me.Num_Start.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Num_End
        '
        Me.Num_End.Location = New System.Drawing.Point(141, 39)
        Me.Num_End.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Num_End.Name = "Num_End"
        Me.Num_End.Size = New System.Drawing.Size(108, 23)
        Me.Num_End.TabIndex = 3
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(15, 17)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(60, 15)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Start Plate"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(138, 17)
        Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(57, 15)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "Last Plate"
        '
        'CheckBox_Horizontalize
        '
        Me.CheckBox_Horizontalize.AutoSize = True
        Me.CheckBox_Horizontalize.Location = New System.Drawing.Point(14, 257)
        Me.CheckBox_Horizontalize.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.CheckBox_Horizontalize.Name = "CheckBox_Horizontalize"
        Me.CheckBox_Horizontalize.Size = New System.Drawing.Size(124, 19)
        Me.CheckBox_Horizontalize.TabIndex = 6
        Me.CheckBox_Horizontalize.Text = "Horizontal Flanges"
        Me.CheckBox_Horizontalize.UseVisualStyleBackColor = True
        '
        'Button_Top
        '
        Me.Button_Top.Location = New System.Drawing.Point(7, 47)
        Me.Button_Top.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Button_Top.Name = "Button_Top"
        Me.Button_Top.Size = New System.Drawing.Size(94, 27)
        Me.Button_Top.TabIndex = 7
        Me.Button_Top.Text = "Top"
        Me.Button_Top.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.CheckBox_PlateNumbers)
        Me.GroupBox1.Controls.Add(Me.Button_Open)
        Me.GroupBox1.Controls.Add(Me.Button_ClearAllTags)
        Me.GroupBox1.Controls.Add(Me.CheckBox_ShowTags)
        Me.GroupBox1.Controls.Add(Me.Button_Slot)
        Me.GroupBox1.Controls.Add(Me.Button_DeleteTags)
        Me.GroupBox1.Controls.Add(Me.Button_Entry)
        Me.GroupBox1.Controls.Add(Me.Button_Join)
        Me.GroupBox1.Controls.Add(Me.Button_Flat)
        Me.GroupBox1.Controls.Add(Me.Button_Top)
        Me.GroupBox1.Location = New System.Drawing.Point(14, 69)
        Me.GroupBox1.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Padding = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.GroupBox1.Size = New System.Drawing.Size(236, 180)
        Me.GroupBox1.TabIndex = 8
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Tag"
        '
        'CheckBox_PlateNumbers
        '
        Me.CheckBox_PlateNumbers.AutoSize = True
        Me.CheckBox_PlateNumbers.Location = New System.Drawing.Point(115, 21)
        Me.CheckBox_PlateNumbers.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.CheckBox_PlateNumbers.Name = "CheckBox_PlateNumbers"
        Me.CheckBox_PlateNumbers.Size = New System.Drawing.Size(101, 19)
        Me.CheckBox_PlateNumbers.TabIndex = 14
        Me.CheckBox_PlateNumbers.Text = "PlateNumbers"
        Me.CheckBox_PlateNumbers.UseVisualStyleBackColor = True
        '
        'Button_Open
        '
        Me.Button_Open.Location = New System.Drawing.Point(8, 147)
        Me.Button_Open.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Button_Open.Name = "Button_Open"
        Me.Button_Open.Size = New System.Drawing.Size(94, 27)
        Me.Button_Open.TabIndex = 13
        Me.Button_Open.Text = "Open"
        Me.Button_Open.UseVisualStyleBackColor = True
        '
        'Button_ClearAllTags
        '
        Me.Button_ClearAllTags.ForeColor = System.Drawing.Color.Crimson
        Me.Button_ClearAllTags.Location = New System.Drawing.Point(115, 47)
        Me.Button_ClearAllTags.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Button_ClearAllTags.Name = "Button_ClearAllTags"
        Me.Button_ClearAllTags.Size = New System.Drawing.Size(113, 27)
        Me.Button_ClearAllTags.TabIndex = 10
        Me.Button_ClearAllTags.Text = "Clear All Tags"
        Me.Button_ClearAllTags.UseVisualStyleBackColor = True
        '
        'CheckBox_ShowTags
        '
        Me.CheckBox_ShowTags.AutoSize = True
        Me.CheckBox_ShowTags.Checked = True
        Me.CheckBox_ShowTags.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckBox_ShowTags.Location = New System.Drawing.Point(8, 23)
        Me.CheckBox_ShowTags.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.CheckBox_ShowTags.Name = "CheckBox_ShowTags"
        Me.CheckBox_ShowTags.Size = New System.Drawing.Size(78, 19)
        Me.CheckBox_ShowTags.TabIndex = 12
        Me.CheckBox_ShowTags.Text = "ShowTags"
        Me.CheckBox_ShowTags.UseVisualStyleBackColor = True
        '
        'Button_Slot
        '
        Me.Button_Slot.Location = New System.Drawing.Point(115, 148)
        Me.Button_Slot.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Button_Slot.Name = "Button_Slot"
        Me.Button_Slot.Size = New System.Drawing.Size(113, 27)
        Me.Button_Slot.TabIndex = 11
        Me.Button_Slot.Text = "Slot"
        Me.Button_Slot.UseVisualStyleBackColor = True
        '
        'Button_DeleteTags
        '
        Me.Button_DeleteTags.ForeColor = System.Drawing.Color.Crimson
        Me.Button_DeleteTags.Location = New System.Drawing.Point(115, 81)
        Me.Button_DeleteTags.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Button_DeleteTags.Name = "Button_DeleteTags"
        Me.Button_DeleteTags.Size = New System.Drawing.Size(113, 27)
        Me.Button_DeleteTags.TabIndex = 9
        Me.Button_DeleteTags.Text = "Delete Selected"
        Me.Button_DeleteTags.UseVisualStyleBackColor = True
        '
        'Button_Entry
        '
        Me.Button_Entry.Location = New System.Drawing.Point(7, 114)
        Me.Button_Entry.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Button_Entry.Name = "Button_Entry"
        Me.Button_Entry.Size = New System.Drawing.Size(94, 27)
        Me.Button_Entry.TabIndex = 10
        Me.Button_Entry.Text = "Entry"
        Me.Button_Entry.UseVisualStyleBackColor = True
        '
        'Button_Join
        '
        Me.Button_Join.Location = New System.Drawing.Point(115, 114)
        Me.Button_Join.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Button_Join.Name = "Button_Join"
        Me.Button_Join.Size = New System.Drawing.Size(113, 27)
        Me.Button_Join.TabIndex = 9
        Me.Button_Join.Text = "Join"
        Me.Button_Join.UseVisualStyleBackColor = True
        '
        'Button_Flat
        '
        Me.Button_Flat.Location = New System.Drawing.Point(7, 81)
        Me.Button_Flat.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Button_Flat.Name = "Button_Flat"
        Me.Button_Flat.Size = New System.Drawing.Size(94, 27)
        Me.Button_Flat.TabIndex = 8
        Me.Button_Flat.Text = "Flat"
        Me.Button_Flat.UseVisualStyleBackColor = True
        '
        'TrechterMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(258, 347)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.CheckBox_Horizontalize)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Num_End)
        Me.Controls.Add(Me.Num_Start)
        Me.Controls.Add(Me.Button_Start)
        Me.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Name = "TrechterMain"
        Me.Text = "TrechterBuilder"
        Me.TopMost = True
        CType(Me.Num_Start, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Num_End, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Button_Start As Button
    Friend WithEvents Num_Start As NumericUpDown
    Friend WithEvents Num_End As NumericUpDown
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents CheckBox_Horizontalize As CheckBox
    Friend WithEvents Button_Top As Button
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents Button_Entry As Button
    Friend WithEvents Button_Join As Button
    Friend WithEvents Button_Flat As Button
    Friend WithEvents Button_Slot As Button
    Friend WithEvents Button_DeleteTags As Button
    Friend WithEvents Button_ClearAllTags As Button
    Friend WithEvents CheckBox_ShowTags As CheckBox
    Friend WithEvents Button_Open As Button
    Friend WithEvents CheckBox_PlateNumbers As CheckBox
End Class
