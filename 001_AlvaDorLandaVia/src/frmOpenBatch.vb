''' <summary>
''' The Open Batch dialog: lists the batches handed to BuildBatchList and lets the user pick one,
''' or several when MultiSelect is True. After OK, Batches holds the picked batches; after Cancel
''' it is empty.
''' </summary>
Friend Class frmOpenBatch
	Inherits Form

#Region "Member Data"
	''' <summary>
	''' The picked batches. Both buttons replace this with a new Collection, so a Cancel never
	''' returns an earlier pick.
	''' </summary>
	Private mBatches As Collection = New Collection()
	''' <summary>
	''' The collection given to BuildBatchList. OK looks up each selected name in it as a key, so it
	''' must be keyed by batch name.
	''' </summary>
	Private mListed As Collection = New Collection()
	Private WithEvents lstBatches As ListBox
	Private WithEvents btnOK As Button
	Private WithEvents btnCancel As Button
#End Region

#Region "Public Properties"
	''' <summary>
	''' This must be set after New, because lstBatches only exists once InitializeComponent has run.
	''' </summary>
	Public WriteOnly Property MultiSelect() As Boolean
		Set(ByVal Value As Boolean)
			If Value Then
				lstBatches.SelectionMode = SelectionMode.MultiExtended
			Else
				lstBatches.SelectionMode = SelectionMode.One
			End If
		End Set
	End Property

	Public ReadOnly Property Batches() As Collection
		Get
			Return mBatches
		End Get
	End Property
#End Region

#Region "Public Methods"
	Public Sub New()
		InitializeComponent()
	End Sub

	Public Sub BuildBatchList(ByVal batches As Collection)
		mListed = batches
		lstBatches.Items.Clear()
		For Each batch As klBatch In batches
			' The list shows names only; OK maps them back to batches through mListed.
			lstBatches.Items.Add(batch.Name)
		Next
	End Sub
#End Region

#Region "Private Methods"
	Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
		mBatches = New Collection
		' SelectedItems follows list order, so rows 0 and 2 give the first and third batch in that
		' order.
		For Each name As String In lstBatches.SelectedItems
			' The name is also the key in mBatches, so two listed batches with one name would make
			' Add throw.
			mBatches.Add(mListed(name), name)
		Next
		Me.DialogResult = DialogResult.OK
		Me.Close()
	End Sub

	Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
		mBatches = New Collection
		Me.DialogResult = DialogResult.Cancel
		Me.Close()
	End Sub

	Private Sub InitializeComponent()
		Me.lstBatches = New ListBox()
		Me.btnOK = New Button()
		Me.btnCancel = New Button()
		Me.SuspendLayout()
		'
		'lstBatches
		'
		Me.lstBatches.Location = New System.Drawing.Point(12, 12)
		Me.lstBatches.Name = "lstBatches"
		Me.lstBatches.Size = New System.Drawing.Size(260, 199)
		Me.lstBatches.TabIndex = 0
		'
		'btnOK
		'
		Me.btnOK.Location = New System.Drawing.Point(116, 222)
		Me.btnOK.Name = "btnOK"
		Me.btnOK.Size = New System.Drawing.Size(75, 23)
		Me.btnOK.TabIndex = 1
		Me.btnOK.Text = "OK"
		'
		'btnCancel
		'
		Me.btnCancel.Location = New System.Drawing.Point(197, 222)
		Me.btnCancel.Name = "btnCancel"
		Me.btnCancel.Size = New System.Drawing.Size(75, 23)
		Me.btnCancel.TabIndex = 2
		Me.btnCancel.Text = "Cancel"
		'
		'frmOpenBatch
		'
		Me.AcceptButton = Me.btnOK
		Me.CancelButton = Me.btnCancel
		Me.ClientSize = New System.Drawing.Size(284, 257)
		Me.Controls.Add(Me.lstBatches)
		Me.Controls.Add(Me.btnOK)
		Me.Controls.Add(Me.btnCancel)
		Me.FormBorderStyle = FormBorderStyle.FixedDialog
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "frmOpenBatch"
		Me.ShowInTaskbar = False
		Me.StartPosition = FormStartPosition.CenterScreen
		Me.Text = "Open Batch"
		Me.ResumeLayout(False)
	End Sub
#End Region
End Class
