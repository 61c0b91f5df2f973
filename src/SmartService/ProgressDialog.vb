''' <summary>
''' Progress form whose cancel button raises the _isCancelled flag for other code to read and
''' disables itself, so the cancel request is made once; fade effects are attached on load.
''' </summary>
Friend Class ProgressDialog
#Region "flags and events"
#Region "class variables"
	''' <summary>
	''' Set only by the cancel click here and never reset.
	''' </summary>
	Friend _isCancelled As Boolean = False
#End Region
#End Region


#Region "Constuctor & Destructor"
	Sub New()
		Me.InitializeComponent()
	End Sub
#End Region

#Region "private Helpers"
#Region "event handlers"
	Protected Overrides ReadOnly Property CreateParams() As System.Windows.Forms.CreateParams
		Get
			Dim myCp As System.Windows.Forms.CreateParams = MyBase.CreateParams
			' Replaces the base form's class style bits.
			myCp.ClassStyle = &H208
			Return myCp
		End Get
	End Property

	Private Sub ButtonCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCancel.Click
		_isCancelled = True
		ButtonCancel.Enabled = False
	End Sub

	Private Sub ProgressDialog_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
		Utilities.AttachFadeEffects(Me)
	End Sub
#End Region
#End Region

End Class
