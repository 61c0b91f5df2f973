Friend Class ProgressForm

    Friend _cancelled As Boolean = False

    Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub ButtonCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonCancel.Click

        ' Cancelling only takes effect when the running work polls this flag.
        _cancelled = True
        ButtonCancel.Enabled = False

    End Sub

    Private Sub ProgressForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        AppHelpers.AttachFadeEffects(Me)

    End Sub

    Protected Overrides ReadOnly Property CreateParams() As System.Windows.Forms.CreateParams
        Get

            ' Make the system menu close item disabled (grayed out)

            Dim cp As CreateParams = MyBase.CreateParams
            ' &H200 is CS_NOCLOSE and &H8 is CS_DBLCLKS; assigning replaces the base class styles
            ' instead of adding to them.
            cp.ClassStyle = &H208
            Return cp

        End Get
    End Property

End Class
