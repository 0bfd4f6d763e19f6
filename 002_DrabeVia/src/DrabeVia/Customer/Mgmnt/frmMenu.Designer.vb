Option Strict Off
Option Explicit On


Namespace DrabeVia.Customer.Mgmnt
    <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
    Partial Public Class frmMenu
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
            Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMenu))
            Me.Label1 = New System.Windows.Forms.Label()
            Me.btnAssetTracking = New System.Windows.Forms.Button()
            Me.picMalarkey = New System.Windows.Forms.PictureBox()
            Me.lblCoreStatus = New System.Windows.Forms.Label()
            Me.lblVersion = New System.Windows.Forms.Label()
            Me.btnExit = New System.Windows.Forms.Button()
            Me.btnSettings = New System.Windows.Forms.Button()
            CType(Me.picMalarkey, System.ComponentModel.ISupportInitialize).BeginInit()
            Me.SuspendLayout()
            '
            'Label1
            '
            Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.Label1.Location = New System.Drawing.Point(72, 110)
            Me.Label1.Name = "Label1"
            Me.Label1.Size = New System.Drawing.Size(224, 64)
            Me.Label1.TabIndex = 0
            Me.Label1.Text = "DrabeVia"
            Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
            '
            'btnAssetTracking
            '
            Me.btnAssetTracking.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.btnAssetTracking.Location = New System.Drawing.Point(77, 198)
            Me.btnAssetTracking.Name = "btnAssetTracking"
            Me.btnAssetTracking.Size = New System.Drawing.Size(191, 82)
            Me.btnAssetTracking.TabIndex = 1
            Me.btnAssetTracking.Text = "Serial Numbers"
            Me.btnAssetTracking.UseVisualStyleBackColor = True
            '
            'picMalarkey
            '
            Me.picMalarkey.BackColor = System.Drawing.Color.Black
            Me.picMalarkey.Image = Global.My.Resources.Resources.LORVOTOR_Logo_White_Horz
            Me.picMalarkey.InitialImage = CType(resources.GetObject("picMalarkey.InitialImage"), System.Drawing.Image)
            Me.picMalarkey.Location = New System.Drawing.Point(77, 0)
            Me.picMalarkey.Name = "picMalarkey"
            Me.picMalarkey.Size = New System.Drawing.Size(191, 93)
            Me.picMalarkey.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
            Me.picMalarkey.TabIndex = 3
            Me.picMalarkey.TabStop = False
            '
            'lblCoreStatus
            '
            Me.lblCoreStatus.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
            Me.lblCoreStatus.BackColor = System.Drawing.Color.Red
            Me.lblCoreStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 16.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.lblCoreStatus.ForeColor = System.Drawing.Color.White
            Me.lblCoreStatus.Location = New System.Drawing.Point(2, 618)
            Me.lblCoreStatus.Name = "lblCoreStatus"
            Me.lblCoreStatus.Size = New System.Drawing.Size(175, 64)
            Me.lblCoreStatus.TabIndex = 4
            Me.lblCoreStatus.Tag = "Link To CoreScheduler: {0}"
            Me.lblCoreStatus.Text = "No Core Link"
            Me.lblCoreStatus.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
            '
            'lblVersion
            '
            Me.lblVersion.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.lblVersion.AutoSize = True
            Me.lblVersion.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
            Me.lblVersion.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.lblVersion.Location = New System.Drawing.Point(262, 663)
            Me.lblVersion.Name = "lblVersion"
            Me.lblVersion.Size = New System.Drawing.Size(144, 19)
            Me.lblVersion.TabIndex = 5
            Me.lblVersion.Text = "Version: Unknown"
            '
            'btnExit
            '
            Me.btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
            Me.btnExit.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.btnExit.Location = New System.Drawing.Point(77, 501)
            Me.btnExit.Name = "btnExit"
            Me.btnExit.Size = New System.Drawing.Size(191, 82)
            Me.btnExit.TabIndex = 6
            Me.btnExit.Text = "Exit"
            Me.btnExit.UseVisualStyleBackColor = True
            '
            'btnSettings
            '
            Me.btnSettings.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.btnSettings.Location = New System.Drawing.Point(77, 400)
            Me.btnSettings.Name = "btnSettings"
            Me.btnSettings.Size = New System.Drawing.Size(191, 82)
            Me.btnSettings.TabIndex = 7
            Me.btnSettings.Text = "Settings"
            Me.btnSettings.UseVisualStyleBackColor = True
            '
            'frmMenu
            '
            Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
            Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
            Me.BackColor = System.Drawing.Color.LightSlateGray
            Me.ClientSize = New System.Drawing.Size(408, 687)
            Me.Controls.Add(Me.btnSettings)
            Me.Controls.Add(Me.btnExit)
            Me.Controls.Add(Me.lblVersion)
            Me.Controls.Add(Me.lblCoreStatus)
            Me.Controls.Add(Me.picMalarkey)
            Me.Controls.Add(Me.btnAssetTracking)
            Me.Controls.Add(Me.Label1)
            Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
            Me.Name = "frmMenu"
            Me.Text = "DrabeVia"
            CType(Me.picMalarkey, System.ComponentModel.ISupportInitialize).EndInit()
            Me.ResumeLayout(False)
            Me.PerformLayout()
        End Sub
        Friend WithEvents Label1 As System.Windows.Forms.Label
        Friend WithEvents btnAssetTracking As System.Windows.Forms.Button
        Friend WithEvents picMalarkey As System.Windows.Forms.PictureBox
        Friend WithEvents lblCoreStatus As System.Windows.Forms.Label
        Friend WithEvents lblVersion As System.Windows.Forms.Label
        Friend WithEvents btnExit As System.Windows.Forms.Button
        Friend WithEvents btnSettings As System.Windows.Forms.Button

    End Class
End Namespace
