''' <summary>
''' An Excel COM add-in built on Add-in Express: it lays out a ribbon tab whose buttons hand the
''' host Excel application to routines defined elsewhere, such as the wind analysis, correlation,
''' import, registration and raw-data steps. At startup it reads the per-user "GreekLanguage"
''' registry value into the shared flag GR and the toggle button's caption. It also hides the two
''' verification groups unless the stored "Code" value starts with "jsample". The WindRose,
''' Correlate and registration handlers put the host in the shared oxl, run IsEditMode (which reads
''' oxl) and clear oxl afterwards. The three raw-data handlers instead switch the thread culture to
''' en-US around their call and then restore it.
''' </summary>
<System.Runtime.InteropServices.Guid("005DAD41-5424-4C71-8AEF-4D8C7CB13F16"), System.Runtime.InteropServices.ProgId("WindRose.AddinModule")> _
Public Class AddinModule
  Inherits AddinExpress.MSO.ADXAddinModule

  Friend WithEvents AdxRibbonTab1 As AddinExpress.MSO.ADXRibbonTab
  Friend WithEvents AdxRibbonGroup1 As AddinExpress.MSO.ADXRibbonGroup
  Friend WithEvents AdxRibbonButton1 As AddinExpress.MSO.ADXRibbonButton
  ''' <summary>
  ''' Serves as the module's Images list and supplies icons by index to AdxRibbonGroup1 (index 0)
  ''' and AdxRibbonButton1 (index 2).
  ''' </summary>
  Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
  Friend WithEvents AdxRibbonGroup2 As AddinExpress.MSO.ADXRibbonGroup
  Friend WithEvents AdxRibbonLabel2 As AddinExpress.MSO.ADXRibbonLabel
  Friend WithEvents AdxRibbonButton2 As AddinExpress.MSO.ADXRibbonButton
  Friend WithEvents AdxRibbonButton3 As AddinExpress.MSO.ADXRibbonButton
  Friend WithEvents AdxRibbonSeparator1 As AddinExpress.MSO.ADXRibbonSeparator
  Friend WithEvents AdxRibbonLabel3 As AddinExpress.MSO.ADXRibbonLabel
  Friend WithEvents AdxRibbonSeparator2 As AddinExpress.MSO.ADXRibbonSeparator
  Friend WithEvents AdxRibbonBox1 As AddinExpress.MSO.ADXRibbonBox
  Friend WithEvents AdxRibbonButtonGroup1 As AddinExpress.MSO.ADXRibbonButtonGroup
  Friend WithEvents AdxRibbonGroup3 As AddinExpress.MSO.ADXRibbonGroup
  ''' <summary>
  ''' Starts hidden, and no handler here makes it visible, so language is chosen through
  ''' AdxRibbonResultsIn instead.
  ''' </summary>
  Friend WithEvents AdxRibbonLanguageComboBox As AddinExpress.MSO.ADXRibbonComboBox
  Friend WithEvents AdxRibbonItem1 As AddinExpress.MSO.ADXRibbonItem
  Friend WithEvents AdxRibbonItem2 As AddinExpress.MSO.ADXRibbonItem
  Friend WithEvents AdxRibbonCorrelateButton As AddinExpress.MSO.ADXRibbonButton
  ''' <summary>
  ''' Index 0 and 1 are the images for the English and Greek combo items respectively.
  ''' </summary>
  Friend WithEvents FlagImageList As System.Windows.Forms.ImageList
  Friend WithEvents AdxRibbonWindRoseButton As AddinExpress.MSO.ADXRibbonButton
  Friend WithEvents AdxRibbonImportButton As AddinExpress.MSO.ADXRibbonButton
  Friend WithEvents AdxRibbonSeparator3 As AddinExpress.MSO.ADXRibbonSeparator
  Friend WithEvents AdxRibbonSeparator4 As AddinExpress.MSO.ADXRibbonSeparator
  Friend WithEvents AdxRibbonInsertCode As AddinExpress.MSO.ADXRibbonButton
  ''' <summary>
  ''' Starts pressed with the English caption, but AddinInitialize overwrites the caption from the
  ''' registry before the user sees it.
  ''' </summary>
  Friend WithEvents AdxRibbonResultsIn As AddinExpress.MSO.ADXRibbonButton
  Friend WithEvents AdxRibbonSeparator5 As AddinExpress.MSO.ADXRibbonSeparator
  Friend WithEvents AdxRibbonSeparator6 As AddinExpress.MSO.ADXRibbonSeparator
  ''' <summary>
  ''' Owns every ribbon control and image list, since each is constructed with this container.
  ''' </summary>
  Private components As System.ComponentModel.IContainer

#Region " Add-in Express automatic code "

  'Required by Add-in Express - do not modify
  'the following code shows the method
  'even if this is an .vb file created in VS.NET IDE
  'you CAN NOT use the VS.NET IDE for editing
  'the method below - use the 'ADX Designer' instead: right mouse click the ADD-IN EXPRESS MODULE 
  'in the IDE Solution Explorer then click View Designer(how this looks like in VS 2010 - other
  'VS.NET versions show slightly different menu items)

  Private Sub InitializeComponent()
    Me.components = New System.ComponentModel.Container
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AddinModule))
    Me.AdxRibbonTab1 = New AddinExpress.MSO.ADXRibbonTab(Me.components)
    Me.AdxRibbonGroup3 = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
    Me.AdxRibbonWindRoseButton = New AddinExpress.MSO.ADXRibbonButton(Me.components)
    Me.AdxRibbonSeparator3 = New AddinExpress.MSO.ADXRibbonSeparator(Me.components)
    Me.AdxRibbonCorrelateButton = New AddinExpress.MSO.ADXRibbonButton(Me.components)
    Me.AdxRibbonSeparator4 = New AddinExpress.MSO.ADXRibbonSeparator(Me.components)
    Me.AdxRibbonImportButton = New AddinExpress.MSO.ADXRibbonButton(Me.components)
    Me.AdxRibbonSeparator5 = New AddinExpress.MSO.ADXRibbonSeparator(Me.components)
    Me.AdxRibbonResultsIn = New AddinExpress.MSO.ADXRibbonButton(Me.components)
    Me.AdxRibbonSeparator6 = New AddinExpress.MSO.ADXRibbonSeparator(Me.components)
    Me.AdxRibbonLanguageComboBox = New AddinExpress.MSO.ADXRibbonComboBox(Me.components)
    Me.AdxRibbonItem1 = New AddinExpress.MSO.ADXRibbonItem(Me.components)
    Me.FlagImageList = New System.Windows.Forms.ImageList(Me.components)
    Me.AdxRibbonItem2 = New AddinExpress.MSO.ADXRibbonItem(Me.components)
    Me.AdxRibbonInsertCode = New AddinExpress.MSO.ADXRibbonButton(Me.components)
    Me.AdxRibbonGroup1 = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
    Me.AdxRibbonButton1 = New AddinExpress.MSO.ADXRibbonButton(Me.components)
    Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
    Me.AdxRibbonGroup2 = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
    Me.AdxRibbonLabel2 = New AddinExpress.MSO.ADXRibbonLabel(Me.components)
    Me.AdxRibbonButton2 = New AddinExpress.MSO.ADXRibbonButton(Me.components)
    Me.AdxRibbonSeparator1 = New AddinExpress.MSO.ADXRibbonSeparator(Me.components)
    Me.AdxRibbonLabel3 = New AddinExpress.MSO.ADXRibbonLabel(Me.components)
    Me.AdxRibbonButton3 = New AddinExpress.MSO.ADXRibbonButton(Me.components)
    Me.AdxRibbonSeparator2 = New AddinExpress.MSO.ADXRibbonSeparator(Me.components)
    Me.AdxRibbonBox1 = New AddinExpress.MSO.ADXRibbonBox(Me.components)
    Me.AdxRibbonButtonGroup1 = New AddinExpress.MSO.ADXRibbonButtonGroup(Me.components)
    '
    'AdxRibbonTab1
    '
    Me.AdxRibbonTab1.Caption = "WindRose"
    Me.AdxRibbonTab1.Controls.Add(Me.AdxRibbonGroup3)
    Me.AdxRibbonTab1.Controls.Add(Me.AdxRibbonGroup1)
    Me.AdxRibbonTab1.Controls.Add(Me.AdxRibbonGroup2)
    Me.AdxRibbonTab1.Id = "adxRibbonTab_9dd6fc8c63774425a8d3cad002a49b2e"
    Me.AdxRibbonTab1.KeyTip = "Mac"
    Me.AdxRibbonTab1.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    '
    'AdxRibbonGroup3
    '
    Me.AdxRibbonGroup3.Caption = "WindRose components"
    Me.AdxRibbonGroup3.Controls.Add(Me.AdxRibbonWindRoseButton)
    Me.AdxRibbonGroup3.Controls.Add(Me.AdxRibbonSeparator3)
    Me.AdxRibbonGroup3.Controls.Add(Me.AdxRibbonCorrelateButton)
    Me.AdxRibbonGroup3.Controls.Add(Me.AdxRibbonSeparator4)
    Me.AdxRibbonGroup3.Controls.Add(Me.AdxRibbonImportButton)
    Me.AdxRibbonGroup3.Controls.Add(Me.AdxRibbonSeparator5)
    Me.AdxRibbonGroup3.Controls.Add(Me.AdxRibbonResultsIn)
    Me.AdxRibbonGroup3.Controls.Add(Me.AdxRibbonSeparator6)
    Me.AdxRibbonGroup3.Controls.Add(Me.AdxRibbonLanguageComboBox)
    Me.AdxRibbonGroup3.Controls.Add(Me.AdxRibbonInsertCode)
    Me.AdxRibbonGroup3.Id = "adxRibbonGroup_e1e79a7b05e040908360d1bc256e18ad"
    Me.AdxRibbonGroup3.ImageMso = "AdpViewDiagramPane"
    Me.AdxRibbonGroup3.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxRibbonGroup3.KeyTip = "Key"
    Me.AdxRibbonGroup3.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    Me.AdxRibbonGroup3.ScreenTip = "ScreenTip"
    Me.AdxRibbonGroup3.SuperTip = "SuperTip"
    '
    'AdxRibbonWindRoseButton
    '
    Me.AdxRibbonWindRoseButton.Caption = "Run wind data analysis"
    Me.AdxRibbonWindRoseButton.Id = "adxRibbonButton_66dc49644a4f4d409bb6c9239d29ead4"
    Me.AdxRibbonWindRoseButton.ImageMso = "ChartRadarChart"
    Me.AdxRibbonWindRoseButton.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxRibbonWindRoseButton.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    Me.AdxRibbonWindRoseButton.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
    '
    'AdxRibbonSeparator3
    '
    Me.AdxRibbonSeparator3.Id = "adxRibbonSeparator_c5e9150930304a729c66d55e32d3797f"
    Me.AdxRibbonSeparator3.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    '
    'AdxRibbonCorrelateButton
    '
    Me.AdxRibbonCorrelateButton.Caption = "Calculate Correlations"
    Me.AdxRibbonCorrelateButton.Id = "adxRibbonButton_9d5f3c1601b646c6b10b3b0515d82bb2"
    Me.AdxRibbonCorrelateButton.ImageMso = "ListSynchronize"
    Me.AdxRibbonCorrelateButton.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxRibbonCorrelateButton.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    Me.AdxRibbonCorrelateButton.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
    '
    'AdxRibbonSeparator4
    '
    Me.AdxRibbonSeparator4.Id = "adxRibbonSeparator_5ab4468bf3c34fb99f71e8b94272e559"
    Me.AdxRibbonSeparator4.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    '
    'AdxRibbonImportButton
    '
    Me.AdxRibbonImportButton.Caption = "Import older version"
    Me.AdxRibbonImportButton.Id = "adxRibbonButton_08aa29bd77da499c96200f9f47d3a440"
    Me.AdxRibbonImportButton.ImageMso = "ImportExcel"
    Me.AdxRibbonImportButton.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxRibbonImportButton.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    Me.AdxRibbonImportButton.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
    '
    'AdxRibbonSeparator5
    '
    Me.AdxRibbonSeparator5.Id = "adxRibbonSeparator_206651a08d524745afd5caa02ee35fed"
    Me.AdxRibbonSeparator5.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    '
    'AdxRibbonResultsIn
    '
    Me.AdxRibbonResultsIn.Caption = "Results in english"
    Me.AdxRibbonResultsIn.Id = "adxRibbonButton_11ac0554abc14d4f9ef2db57c1659aaa"
    Me.AdxRibbonResultsIn.ImageMso = "ViewOnlineConnection"
    Me.AdxRibbonResultsIn.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxRibbonResultsIn.Pressed = True
    Me.AdxRibbonResultsIn.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    Me.AdxRibbonResultsIn.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
    '
    'AdxRibbonSeparator6
    '
    Me.AdxRibbonSeparator6.Id = "adxRibbonSeparator_63a5ba68c5c741fe9c8e957db9fc1e04"
    Me.AdxRibbonSeparator6.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    '
    'AdxRibbonLanguageComboBox
    '
    Me.AdxRibbonLanguageComboBox.Caption = "Results in"
    Me.AdxRibbonLanguageComboBox.Id = "adxRibbonComboBox_d341497d08b44f3bbb812b9f6d43998f"
    Me.AdxRibbonLanguageComboBox.ImageMso = "MapContactAddress"
    Me.AdxRibbonLanguageComboBox.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxRibbonLanguageComboBox.Items.Add(Me.AdxRibbonItem1)
    Me.AdxRibbonLanguageComboBox.Items.Add(Me.AdxRibbonItem2)
    Me.AdxRibbonLanguageComboBox.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    Me.AdxRibbonLanguageComboBox.SizeString = "(choose language)"
    Me.AdxRibbonLanguageComboBox.Text = "(choose language)"
    Me.AdxRibbonLanguageComboBox.Visible = False
    '
    'AdxRibbonItem1
    '
    Me.AdxRibbonItem1.Caption = "English"
    Me.AdxRibbonItem1.Id = "adxRibbonItem_21220403211a4f5fb1f459cc122ae09b"
    Me.AdxRibbonItem1.Image = 0
    Me.AdxRibbonItem1.ImageList = Me.FlagImageList
    Me.AdxRibbonItem1.ImageTransparentColor = System.Drawing.Color.Transparent
    '
    'FlagImageList
    '
    Me.FlagImageList.ImageStream = CType(resources.GetObject("FlagImageList.ImageStream"), System.Windows.Forms.ImageListStreamer)
    Me.FlagImageList.TransparentColor = System.Drawing.Color.Transparent
    Me.FlagImageList.Images.SetKeyName(0, "great_britain (48x48).ico")
    Me.FlagImageList.Images.SetKeyName(1, "greece (48x48).ico")
    '
    'AdxRibbonItem2
    '
    Me.AdxRibbonItem2.Caption = "Greek"
    Me.AdxRibbonItem2.Id = "adxRibbonItem_d888c5561e394ac7b8f1871a769f5a0c"
    Me.AdxRibbonItem2.Image = 1
    Me.AdxRibbonItem2.ImageList = Me.FlagImageList
    Me.AdxRibbonItem2.ImageTransparentColor = System.Drawing.Color.Transparent
    '
    'AdxRibbonInsertCode
    '
    Me.AdxRibbonInsertCode.Caption = "Enter Registration Code"
    Me.AdxRibbonInsertCode.Id = "adxRibbonButton_328cf5de886f43da8b3399660e0ee9a0"
    Me.AdxRibbonInsertCode.ImageMso = "InsertHighPrivilegeBlock"
    Me.AdxRibbonInsertCode.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxRibbonInsertCode.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    Me.AdxRibbonInsertCode.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
    '
    'AdxRibbonGroup1
    '
    Me.AdxRibbonGroup1.Caption = "RSD Verification"
    Me.AdxRibbonGroup1.Controls.Add(Me.AdxRibbonButton1)
    Me.AdxRibbonGroup1.Id = "adxRibbonGroup_2c52d2e3dae8470092d66b6a5f6313c1"
    Me.AdxRibbonGroup1.Image = 0
    Me.AdxRibbonGroup1.ImageList = Me.ImageList1
    Me.AdxRibbonGroup1.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxRibbonGroup1.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    Me.AdxRibbonGroup1.ScreenTip = "Macro for IEA RP15 results"
    '
    'AdxRibbonButton1
    '
    Me.AdxRibbonButton1.Caption = "IEA RP15"
    Me.AdxRibbonButton1.Description = "Cup/Lidar Verification tests"
    Me.AdxRibbonButton1.Id = "adxRibbonButton_1bb77bb89c4c4999a49596cea6a3ce72"
    Me.AdxRibbonButton1.Image = 2
    Me.AdxRibbonButton1.ImageList = Me.ImageList1
    Me.AdxRibbonButton1.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxRibbonButton1.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    Me.AdxRibbonButton1.Size = AddinExpress.MSO.ADXRibbonXControlSize.Large
    '
    'ImageList1
    '
    Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
    Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
    Me.ImageList1.Images.SetKeyName(0, "iea1.jpg")
    Me.ImageList1.Images.SetKeyName(1, "miscA28.ico")
    Me.ImageList1.Images.SetKeyName(2, "iea logo_48x48.ico")
    '
    'AdxRibbonGroup2
    '
    Me.AdxRibbonGroup2.Caption = "cFP & cRIO Analysis"
    Me.AdxRibbonGroup2.Controls.Add(Me.AdxRibbonLabel2)
    Me.AdxRibbonGroup2.Controls.Add(Me.AdxRibbonButton2)
    Me.AdxRibbonGroup2.Controls.Add(Me.AdxRibbonSeparator1)
    Me.AdxRibbonGroup2.Controls.Add(Me.AdxRibbonLabel3)
    Me.AdxRibbonGroup2.Controls.Add(Me.AdxRibbonButton3)
    Me.AdxRibbonGroup2.Controls.Add(Me.AdxRibbonSeparator2)
    Me.AdxRibbonGroup2.Controls.Add(Me.AdxRibbonBox1)
    Me.AdxRibbonGroup2.Controls.Add(Me.AdxRibbonButtonGroup1)
    Me.AdxRibbonGroup2.Id = "adxRibbonGroup_43112faeb3a14b07a1ed334d4f4d75ed"
    Me.AdxRibbonGroup2.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxRibbonGroup2.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    '
    'AdxRibbonLabel2
    '
    Me.AdxRibbonLabel2.Caption = "PowerPerformance"
    Me.AdxRibbonLabel2.Id = "adxRibbonLabel_64dcb3ef544b4a4688a3296d827ed240"
    Me.AdxRibbonLabel2.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    '
    'AdxRibbonButton2
    '
    Me.AdxRibbonButton2.Caption = "Sync raw data"
    Me.AdxRibbonButton2.Id = "adxRibbonButton_2dc7653f07914290ab5ebbaeb1f987d5"
    Me.AdxRibbonButton2.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxRibbonButton2.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    '
    'AdxRibbonSeparator1
    '
    Me.AdxRibbonSeparator1.Id = "adxRibbonSeparator_0061778c8b6449c1b3be5d41f94796e2"
    Me.AdxRibbonSeparator1.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    '
    'AdxRibbonLabel3
    '
    Me.AdxRibbonLabel3.Caption = "RefMastOnly"
    Me.AdxRibbonLabel3.Id = "adxRibbonLabel_4c95b972590346c7ba26f0b08dc4d67a"
    Me.AdxRibbonLabel3.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    '
    'AdxRibbonButton3
    '
    Me.AdxRibbonButton3.Caption = "ProcessRawData"
    Me.AdxRibbonButton3.Id = "adxRibbonButton_8bd073e3be5f4c10a3c9c5ac10e9d78a"
    Me.AdxRibbonButton3.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxRibbonButton3.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    '
    'AdxRibbonSeparator2
    '
    Me.AdxRibbonSeparator2.Id = "adxRibbonSeparator_8514a7b9dba448128c0e72f661833d3f"
    Me.AdxRibbonSeparator2.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    '
    'AdxRibbonBox1
    '
    Me.AdxRibbonBox1.Id = "adxRibbonBox_32bbc374db1d4c529c62348abedee604"
    Me.AdxRibbonBox1.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    '
    'AdxRibbonButtonGroup1
    '
    Me.AdxRibbonButtonGroup1.Id = "adxRibbonButtonGroup_439dc0365a2245ec8f39b18c03ab92a2"
    Me.AdxRibbonButtonGroup1.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    '
    'AddinModule
    '
    Me.AddinName = "WindRose2"
    Me.Description = "The new COM Add-in of the WindRose software for wind data analysis"
    Me.Images = Me.ImageList1
    Me.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaExcel

  End Sub

  ''' <summary>
  ''' Creates the container on demand if InitializeComponent has not run yet, so callers never
  ''' receive Nothing.
  ''' </summary>
  Public Overrides Function GetContainer() As System.ComponentModel.IContainer
    If components Is Nothing Then
      components = New System.ComponentModel.Container
    End If
    Return components
  End Function
  ''' <summary>
  ''' Run during COM registration of the assembly and passes the type to Add-in Express for its own
  ''' registration.
  ''' </summary>
  <System.Runtime.InteropServices.ComRegisterFunction()> _
  Public Shared Sub AddinRegister(ByVal t As System.Type)
    AddinExpress.MSO.ADXAddinModule.ADXRegister(t)
  End Sub
  ''' <summary>
  ''' The unregistration counterpart of AddinRegister, again delegating to Add-in Express.
  ''' </summary>
  <System.Runtime.InteropServices.ComUnregisterFunction()> _
  Public Shared Sub AddinUnregister(ByVal t As System.Type)
    AddinExpress.MSO.ADXAddinModule.ADXUnregister(t)
  End Sub

  ''' <summary>
  ''' Adds nothing to the base behaviour.
  ''' </summary>
  Public Overrides Sub UninstallControls()
    MyBase.UninstallControls()
  End Sub
#End Region

  Public Sub New()
    MyBase.New()

    'This call is required by the Component Designer.
    InitializeComponent()

    'Please add any initialization code to the AddinInitialize event handler
  End Sub
  ''' <summary>
  ''' Shared by the raw-data handlers; each overwrites both fields on entry, so they only hold the
  ''' culture of the most recent click.
  ''' </summary>
  Public NewCulture As Globalization.CultureInfo
  Public OldCulture As Globalization.CultureInfo
    '--------------------------------------------------------------------------------------------------------
  Private Sub AddinModule_AddinInitialize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.AddinInitialize
    ' Runs before the captions are set, so hidden groups never flash visible.
    HideMyButtons()
    ' The version is fixed in code and formatted with the current culture, e.g. "WindRose
    ' components  (ver.4.42 - 64bit)"; a culture with a comma separator would show "4,42".
    AdxRibbonGroup3.Caption = "WindRose components  " & _
      "(ver." & (4.42F).ToString & _
      IIf(Environment.Is64BitProcess = True, " - 64bit)", " - 32bit)")
    ' -1 is the default when the value is missing, which marks a first run and is then stored as
    ' 0.
    tempInt1 = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\WindRose", "GreekLanguage", -1)

    If tempInt1 = -1 Then
      My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\WindRose", "GreekLanguage", 0)
    End If

    ' Any other stored number, such as the 1 written by the toggle, selects Greek.
    If tempInt1 = 0 Or tempInt1 = -1 Then
      Me.AdxRibbonResultsIn.AsRibbonButton.Caption = "Results in english"
      GR = False
    Else
      Me.AdxRibbonResultsIn.AsRibbonButton.Caption = "Results in greek"
      GR = True
    End If
  End Sub
  '#######################################################################################################
  '#######################################################################################################
  Public ReadOnly Property ExcelApp() As Excel._Application
    Get
      ' SupportedApps is Excel only, so the host is cast straight to the Excel application
      ' interface.
      Return CType(HostApplication, Excel._Application)
    End Get
  End Property
  '#######################################################################################################
  '#######################################################################################################
  Private Sub AdxRibbonButton1_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles AdxRibbonButton1.OnClick
    Try
      Dim ped As String
      ' Cell B1 of the "Config" sheet must hold a path; if the sheet is absent the read throws and
      ' the Catch assumes the workbook is not open.
      ped = ExcelApp.Worksheets("Config").Cells(1, 2).value
      ' Dir returns an empty string when nothing exists at that path.
      If Dir(ped) = "" Then
        MsgBox(ped & " does NOT exists!", vbCritical)
        Exit Sub
      End If
    Catch ex As Exception
      MsgBox("First open the IEA RSD.xlsx", vbInformation, "File IEA RSD.xlsx NOT opened")
      Exit Sub
    End Try
    ' Saves the user's culture so it can be put back once TheMain returns; the message boxes show
    ' the date pattern before and after the switch.
    OldCulture = Threading.Thread.CurrentThread.CurrentCulture
    MsgBox("Old Culture Name: " & OldCulture.Name)
    MsgBox(OldCulture.DateTimeFormat.ShortDatePattern)
    NewCulture = New System.Globalization.CultureInfo("en-US")
    Threading.Thread.CurrentThread.CurrentCulture = NewCulture
    MsgBox("New Culture Name: " & NewCulture.Name)
    MsgBox(NewCulture.DateTimeFormat.ShortDatePattern)
    TheMain(ExcelApp)
    Threading.Thread.CurrentThread.CurrentCulture = OldCulture
  End Sub
  '#######################################################################################################
  Private Sub AdxRibbonButton2_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles AdxRibbonButton2.OnClick
    ' Same culture swap as the IEA button, without the diagnostic messages.
    OldCulture = Threading.Thread.CurrentThread.CurrentCulture
    NewCulture = New System.Globalization.CultureInfo("en-US")
    Threading.Thread.CurrentThread.CurrentCulture = NewCulture
    SyncRAWfiles(ExcelApp)
    Threading.Thread.CurrentThread.CurrentCulture = OldCulture
  End Sub
  '#######################################################################################################
  Private Sub AdxRibbonButton3_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles AdxRibbonButton3.OnClick
    OldCulture = Threading.Thread.CurrentThread.CurrentCulture
    NewCulture = New System.Globalization.CultureInfo("en-US")
    Threading.Thread.CurrentThread.CurrentCulture = NewCulture
    ProcessRAWfilesDev1(ExcelApp)
    Threading.Thread.CurrentThread.CurrentCulture = OldCulture
  End Sub
  '#######################################################################################################
  Private Sub AdxRibbonCorrelateButton_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles AdxRibbonCorrelateButton.OnClick
    ' Must be assigned before IsEditMode, which calls Goto on oxl.
    oxl = ExcelApp
    If Not IsEditMode() Then
      Correlate.Start(oxl)
    End If
    ' Clears the shared reference so it is not kept after the worker returns.
    oxl = Nothing
  End Sub
  '#######################################################################################################
  '#######################################################################################################
  Private Sub AdxRibbonWindRoseButton_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles AdxRibbonWindRoseButton.OnClick
    ' Val reads the leading number of the version string, e.g. "16.0" gives 16, leaving only
    ' IsExcelGE2007 True; "8.0" sets only IsExcel97.
    oxl = ExcelApp
    IsExcel95 = False
    If Val(oxl.Version) = 7 Then
      IsExcel95 = True
    End If
    IsExcel97 = False
    If Val(oxl.Version) = 8 Then
      IsExcel97 = True
    End If
    IsExcelGE2007 = False
    If Val(oxl.Version) >= 12 Then
      IsExcelGE2007 = True
    End If
    If Not IsEditMode() Then
      WindRose.Start(oxl)
    End If
    oxl = Nothing
  End Sub
  '#######################################################################################################
  '#######################################################################################################
  Private Sub AdxRibbonImportButton_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles AdxRibbonImportButton.OnClick
    ' Unlike the other handlers, this one runs no edit-mode check and leaves oxl set after the
    ' form is shown.
    oxl = ExcelApp
    Dim oImport As Import
    oImport = New Import()
    oImport.Show()
  End Sub
  '#######################################################################################################
  Private Sub AdxRibbonInsertCode_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles AdxRibbonInsertCode.OnClick
    oxl = ExcelApp
    If Not IsEditMode() Then
      CheckRegistration(oxl)
    End If
    oxl = Nothing
  End Sub
  '#######################################################################################################
  Private Sub AdxRibbonResultsIn_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles AdxRibbonResultsIn.OnClick
    ' Here a missing value defaults to 0, so it is treated as English and the click switches to
    ' Greek.
    tempInt1 = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\WindRose", "GreekLanguage", 0)
    If tempInt1 = 0 Then
      ' The Greek message mirrors the English one in the Else branch; GR changes immediately even
      ' though the message speaks of the next run.
      MsgBox("Από την ΕΠΟΜΕΝΗ εκτέλεση του προγράμματος τα αποτελέσματα θα εμφανίζονται στα ελληνικά", MsgBoxStyle.Information, "WindRose")
      My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\WindRose", "GreekLanguage", 1)
      Me.AdxRibbonResultsIn.AsRibbonButton.Caption = "Results in greek"
      GR = True
      ' The icon is changed along with the caption so the pressed state shows the chosen language.
      Me.AdxRibbonResultsIn.AsRibbonButton.ImageMso = "SymbolsDialog"
    Else
      MsgBox("In the NEXT run, WindRose will display the results in English", MsgBoxStyle.Information, "WindRose")
      My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\WindRose", "GreekLanguage", 0)
      Me.AdxRibbonResultsIn.AsRibbonButton.Caption = "Results in english"
      GR = False
      Me.AdxRibbonResultsIn.AsRibbonButton.ImageMso = "ViewOnlineConnection"
    End If
  End Sub
  '#######################################################################################################
  Private Sub HideMyButtons()
    ' The registry default is used when the "Code" value is missing.
    kleidi = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\WindRose", "Code", "")
    ' Only the first seven characters count, e.g. "jsample42" keeps both groups visible while any
    ' other code hides them.
    If Mid(kleidi, 1, 7) <> "jsample" Then
      Me.AdxRibbonGroup1.Visible = False
      Me.AdxRibbonGroup2.Visible = False
    End If
  End Sub
  '#######################################################################################################
  Private Function IsEditMode() As Boolean
    Dim Errored As Boolean = False
    Try
      ' "###" is not a valid reference, so Goto throws; edit mode is judged from the exception
      ' message rather than from the call succeeding.
      oxl.Goto("###")
    Catch ex As Exception
      ' Every exception is caught, but only messages starting with "Exception" count as edit mode;
      ' any other failure returns False and lets the caller proceed.
      If ex.Message.StartsWith("Exception") Then
        Errored = True
        MsgBox("Excel is in EDIT mode", MsgBoxStyle.Exclamation)
      End If
    End Try
    Return (Errored)
  End Function
  '#######################################################################################################
  '#######################################################################################################
  Function check() As Boolean
    ' Returns True without reading any state.
    Return True
  End Function
  Sub check1()
    ' Only shows a fixed message box.
    MsgBox("Check1 sub !!!", MsgBoxStyle.Exclamation)
  End Sub
  '#######################################################################################################
End Class
