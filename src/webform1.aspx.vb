Option Explicit On 

''' <summary>
''' Code-behind for a page that runs no code of its own: the designer setup is empty and the load
''' handler does nothing.
''' </summary>
Public Class WebForm1
	Inherits System.Web.UI.Page

#Region " Windows Form Designer generated code "

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub
	Private designerPlaceholderDeclaration As System.Object
	

	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: This method call is required by the Web Form Designer
		'Do not modify it using the code editor.
		InitializeComponent()
	End Sub

#End Region

	''' <summary>
	''' Empty, so what the page shows comes from its markup and the controls it declares.
	''' </summary>
	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		'Place user code here to initialize the page


	End Sub

End Class
