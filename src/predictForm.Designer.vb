<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class predictForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(predictForm))
        Me.ListBox_IV1 = New System.Windows.Forms.ListBox()
        Me.Label_iv1 = New System.Windows.Forms.Label()
        Me.Label_iv_final = New System.Windows.Forms.Label()
        Me.btn_selectall = New System.Windows.Forms.Button()
        Me.btn_deselect_iv1 = New System.Windows.Forms.Button()
        Me.ListBox_IV2 = New System.Windows.Forms.ListBox()
        Me.ListBox_IV3 = New System.Windows.Forms.ListBox()
        Me.btn_runprediction = New System.Windows.Forms.Button()
        Me.Label_iv2 = New System.Windows.Forms.Label()
        Me.Label_iv3 = New System.Windows.Forms.Label()
        Me.btn_add_iv1 = New System.Windows.Forms.Button()
        Me.ListBox_dv = New System.Windows.Forms.ListBox()
        Me.Label_dv = New System.Windows.Forms.Label()
        Me.btn_add_iv2 = New System.Windows.Forms.Button()
        Me.btn_add_iv3 = New System.Windows.Forms.Button()
        Me.btn_deselect_all2 = New System.Windows.Forms.Button()
        Me.ListBox_IV_final = New System.Windows.Forms.ListBox()
        Me.btn_cancel = New System.Windows.Forms.Button()
        Me.btn_deselect_iv2 = New System.Windows.Forms.Button()
        Me.btn_deselect_iv3 = New System.Windows.Forms.Button()
        Me.btn_remove_iv = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ListBox_IV1
        '
        Me.ListBox_IV1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ListBox_IV1.FormattingEnabled = True
        Me.ListBox_IV1.ItemHeight = 20
        Me.ListBox_IV1.Location = New System.Drawing.Point(19, 61)
        Me.ListBox_IV1.Name = "ListBox_IV1"
        Me.ListBox_IV1.ScrollAlwaysVisible = True
        Me.ListBox_IV1.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.ListBox_IV1.Size = New System.Drawing.Size(254, 144)
        Me.ListBox_IV1.TabIndex = 0
        '
        'Label_iv1
        '
        Me.Label_iv1.AutoSize = True
        Me.Label_iv1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label_iv1.Location = New System.Drawing.Point(19, 34)
        Me.Label_iv1.Name = "Label_iv1"
        Me.Label_iv1.Size = New System.Drawing.Size(153, 20)
        Me.Label_iv1.TabIndex = 1
        Me.Label_iv1.Text = "Clicks in Bb features"
        '
        'Label_iv_final
        '
        Me.Label_iv_final.AutoSize = True
        Me.Label_iv_final.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label_iv_final.Location = New System.Drawing.Point(440, 151)
        Me.Label_iv_final.Name = "Label_iv_final"
        Me.Label_iv_final.Size = New System.Drawing.Size(135, 20)
        Me.Label_iv_final.TabIndex = 2
        Me.Label_iv_final.Text = "Selected factor(s)"
        '
        'btn_selectall
        '
        Me.btn_selectall.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.btn_selectall.Location = New System.Drawing.Point(289, 125)
        Me.btn_selectall.Name = "btn_selectall"
        Me.btn_selectall.Size = New System.Drawing.Size(75, 23)
        Me.btn_selectall.TabIndex = 4
        Me.btn_selectall.Text = "Select all"
        Me.btn_selectall.UseVisualStyleBackColor = True
        '
        'btn_deselect_iv1
        '
        Me.btn_deselect_iv1.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.btn_deselect_iv1.Location = New System.Drawing.Point(289, 183)
        Me.btn_deselect_iv1.Name = "btn_deselect_iv1"
        Me.btn_deselect_iv1.Size = New System.Drawing.Size(75, 47)
        Me.btn_deselect_iv1.TabIndex = 5
        Me.btn_deselect_iv1.Text = "Deselect all"
        Me.btn_deselect_iv1.UseVisualStyleBackColor = True
        '
        'ListBox_IV2
        '
        Me.ListBox_IV2.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ListBox_IV2.FormattingEnabled = True
        Me.ListBox_IV2.ItemHeight = 20
        Me.ListBox_IV2.Location = New System.Drawing.Point(19, 253)
        Me.ListBox_IV2.Name = "ListBox_IV2"
        Me.ListBox_IV2.ScrollAlwaysVisible = True
        Me.ListBox_IV2.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.ListBox_IV2.Size = New System.Drawing.Size(254, 104)
        Me.ListBox_IV2.TabIndex = 6
        '
        'ListBox_IV3
        '
        Me.ListBox_IV3.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ListBox_IV3.FormattingEnabled = True
        Me.ListBox_IV3.ItemHeight = 20
        Me.ListBox_IV3.Location = New System.Drawing.Point(19, 405)
        Me.ListBox_IV3.Name = "ListBox_IV3"
        Me.ListBox_IV3.ScrollAlwaysVisible = True
        Me.ListBox_IV3.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.ListBox_IV3.Size = New System.Drawing.Size(254, 104)
        Me.ListBox_IV3.TabIndex = 7
        '
        'btn_runprediction
        '
        Me.btn_runprediction.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.btn_runprediction.Location = New System.Drawing.Point(444, 587)
        Me.btn_runprediction.Name = "btn_runprediction"
        Me.btn_runprediction.Size = New System.Drawing.Size(96, 50)
        Me.btn_runprediction.TabIndex = 8
        Me.btn_runprediction.Text = "Run Prediction"
        Me.btn_runprediction.UseVisualStyleBackColor = True
        '
        'Label_iv2
        '
        Me.Label_iv2.AutoSize = True
        Me.Label_iv2.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label_iv2.Location = New System.Drawing.Point(19, 229)
        Me.Label_iv2.Name = "Label_iv2"
        Me.Label_iv2.Size = New System.Drawing.Size(195, 20)
        Me.Label_iv2.TabIndex = 9
        Me.Label_iv2.Text = "Clicks in Content Materials"
        '
        'Label_iv3
        '
        Me.Label_iv3.AutoSize = True
        Me.Label_iv3.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label_iv3.Location = New System.Drawing.Point(19, 381)
        Me.Label_iv3.Name = "Label_iv3"
        Me.Label_iv3.Size = New System.Drawing.Size(179, 20)
        Me.Label_iv3.TabIndex = 10
        Me.Label_iv3.Text = "Grades in Grade Center"
        '
        'btn_add_iv1
        '
        Me.btn_add_iv1.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.btn_add_iv1.Location = New System.Drawing.Point(289, 154)
        Me.btn_add_iv1.Name = "btn_add_iv1"
        Me.btn_add_iv1.Size = New System.Drawing.Size(75, 23)
        Me.btn_add_iv1.TabIndex = 11
        Me.btn_add_iv1.Text = "Add"
        Me.btn_add_iv1.UseVisualStyleBackColor = True
        '
        'ListBox_dv
        '
        Me.ListBox_dv.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!)
        Me.ListBox_dv.FormattingEnabled = True
        Me.ListBox_dv.ItemHeight = 20
        Me.ListBox_dv.Location = New System.Drawing.Point(212, 35)
        Me.ListBox_dv.Name = "ListBox_dv"
        Me.ListBox_dv.ScrollAlwaysVisible = True
        Me.ListBox_dv.Size = New System.Drawing.Size(361, 84)
        Me.ListBox_dv.TabIndex = 12
        '
        'Label_dv
        '
        Me.Label_dv.AutoSize = True
        Me.Label_dv.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label_dv.Location = New System.Drawing.Point(209, 13)
        Me.Label_dv.Name = "Label_dv"
        Me.Label_dv.Size = New System.Drawing.Size(432, 20)
        Me.Label_dv.TabIndex = 13
        Me.Label_dv.Text = "Select One dependent variable (i.e., what you are predicting)"
        '
        'btn_add_iv2
        '
        Me.btn_add_iv2.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.btn_add_iv2.Location = New System.Drawing.Point(289, 282)
        Me.btn_add_iv2.Name = "btn_add_iv2"
        Me.btn_add_iv2.Size = New System.Drawing.Size(75, 23)
        Me.btn_add_iv2.TabIndex = 14
        Me.btn_add_iv2.Text = "Add"
        Me.btn_add_iv2.UseVisualStyleBackColor = True
        '
        'btn_add_iv3
        '
        Me.btn_add_iv3.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.btn_add_iv3.Location = New System.Drawing.Point(290, 433)
        Me.btn_add_iv3.Name = "btn_add_iv3"
        Me.btn_add_iv3.Size = New System.Drawing.Size(75, 23)
        Me.btn_add_iv3.TabIndex = 15
        Me.btn_add_iv3.Text = "Add"
        Me.btn_add_iv3.UseVisualStyleBackColor = True
        '
        'btn_deselect_all2
        '
        Me.btn_deselect_all2.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.btn_deselect_all2.Location = New System.Drawing.Point(731, 374)
        Me.btn_deselect_all2.Name = "btn_deselect_all2"
        Me.btn_deselect_all2.Size = New System.Drawing.Size(75, 70)
        Me.btn_deselect_all2.TabIndex = 16
        Me.btn_deselect_all2.Text = "Remove all factors"
        Me.btn_deselect_all2.UseVisualStyleBackColor = True
        '
        'ListBox_IV_final
        '
        Me.ListBox_IV_final.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ListBox_IV_final.FormattingEnabled = True
        Me.ListBox_IV_final.ItemHeight = 20
        Me.ListBox_IV_final.Location = New System.Drawing.Point(444, 186)
        Me.ListBox_IV_final.Name = "ListBox_IV_final"
        Me.ListBox_IV_final.ScrollAlwaysVisible = True
        Me.ListBox_IV_final.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.ListBox_IV_final.Size = New System.Drawing.Size(271, 384)
        Me.ListBox_IV_final.TabIndex = 17
        '
        'btn_cancel
        '
        Me.btn_cancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.btn_cancel.Location = New System.Drawing.Point(562, 587)
        Me.btn_cancel.Name = "btn_cancel"
        Me.btn_cancel.Size = New System.Drawing.Size(96, 50)
        Me.btn_cancel.TabIndex = 18
        Me.btn_cancel.Text = "Cancel"
        Me.btn_cancel.UseVisualStyleBackColor = True
        '
        'btn_deselect_iv2
        '
        Me.btn_deselect_iv2.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.btn_deselect_iv2.Location = New System.Drawing.Point(290, 311)
        Me.btn_deselect_iv2.Name = "btn_deselect_iv2"
        Me.btn_deselect_iv2.Size = New System.Drawing.Size(75, 46)
        Me.btn_deselect_iv2.TabIndex = 19
        Me.btn_deselect_iv2.Text = "Deselect all"
        Me.btn_deselect_iv2.UseVisualStyleBackColor = True
        '
        'btn_deselect_iv3
        '
        Me.btn_deselect_iv3.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.btn_deselect_iv3.Location = New System.Drawing.Point(290, 462)
        Me.btn_deselect_iv3.Name = "btn_deselect_iv3"
        Me.btn_deselect_iv3.Size = New System.Drawing.Size(75, 47)
        Me.btn_deselect_iv3.TabIndex = 20
        Me.btn_deselect_iv3.Text = "Deselect all"
        Me.btn_deselect_iv3.UseVisualStyleBackColor = True
        '
        'btn_remove_iv
        '
        Me.btn_remove_iv.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.btn_remove_iv.Location = New System.Drawing.Point(731, 285)
        Me.btn_remove_iv.Name = "btn_remove_iv"
        Me.btn_remove_iv.Size = New System.Drawing.Size(75, 67)
        Me.btn_remove_iv.TabIndex = 21
        Me.btn_remove_iv.Text = "Remove selected factor(s)"
        Me.btn_remove_iv.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.Label1.Location = New System.Drawing.Point(425, 648)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(368, 60)
        Me.Label1.TabIndex = 22
        Me.Label1.Text = "This program uses multiple linear regress to analyse the data.  However, model as" &
    "sumptions are not checked."
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.btn_deselect_iv3)
        Me.GroupBox1.Controls.Add(Me.btn_deselect_iv2)
        Me.GroupBox1.Controls.Add(Me.btn_add_iv3)
        Me.GroupBox1.Controls.Add(Me.btn_add_iv2)
        Me.GroupBox1.Controls.Add(Me.btn_add_iv1)
        Me.GroupBox1.Controls.Add(Me.Label_iv3)
        Me.GroupBox1.Controls.Add(Me.Label_iv2)
        Me.GroupBox1.Controls.Add(Me.ListBox_IV3)
        Me.GroupBox1.Controls.Add(Me.ListBox_IV2)
        Me.GroupBox1.Controls.Add(Me.btn_deselect_iv1)
        Me.GroupBox1.Controls.Add(Me.btn_selectall)
        Me.GroupBox1.Controls.Add(Me.Label_iv1)
        Me.GroupBox1.Controls.Add(Me.ListBox_IV1)
        Me.GroupBox1.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.GroupBox1.Location = New System.Drawing.Point(0, 153)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(382, 528)
        Me.GroupBox1.TabIndex = 23
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Factors affecting dependent variable"
        '
        'predictForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(912, 717)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btn_remove_iv)
        Me.Controls.Add(Me.btn_cancel)
        Me.Controls.Add(Me.ListBox_IV_final)
        Me.Controls.Add(Me.btn_deselect_all2)
        Me.Controls.Add(Me.Label_dv)
        Me.Controls.Add(Me.ListBox_dv)
        Me.Controls.Add(Me.btn_runprediction)
        Me.Controls.Add(Me.Label_iv_final)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "predictForm"
        Me.Text = "Prediction"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ListBox_IV1 As System.Windows.Forms.ListBox
    Friend WithEvents Label_iv1 As System.Windows.Forms.Label
    Friend WithEvents Label_iv_final As System.Windows.Forms.Label
    Friend WithEvents btn_selectall As System.Windows.Forms.Button
    Friend WithEvents btn_deselect_iv1 As System.Windows.Forms.Button
    Friend WithEvents ListBox_IV2 As System.Windows.Forms.ListBox
    Friend WithEvents ListBox_IV3 As System.Windows.Forms.ListBox
    Friend WithEvents btn_runprediction As System.Windows.Forms.Button
    Friend WithEvents Label_iv2 As System.Windows.Forms.Label
    Friend WithEvents Label_iv3 As System.Windows.Forms.Label
    Friend WithEvents btn_add_iv1 As System.Windows.Forms.Button
    Friend WithEvents ListBox_dv As System.Windows.Forms.ListBox
    Friend WithEvents Label_dv As System.Windows.Forms.Label
    Friend WithEvents btn_add_iv2 As System.Windows.Forms.Button
    Friend WithEvents btn_add_iv3 As System.Windows.Forms.Button
    Friend WithEvents btn_deselect_all2 As System.Windows.Forms.Button
    Friend WithEvents ListBox_IV_final As System.Windows.Forms.ListBox
    Friend WithEvents btn_cancel As System.Windows.Forms.Button
    Friend WithEvents btn_deselect_iv2 As System.Windows.Forms.Button
    Friend WithEvents btn_deselect_iv3 As System.Windows.Forms.Button
    Friend WithEvents btn_remove_iv As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
End Class
