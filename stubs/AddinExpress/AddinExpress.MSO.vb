' Stand-in for Add-in Express (AddinExpress.MSO): the product cannot be had here, so this holds only what AddinModule uses plus hooks for a host.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Namespace AddinExpress.MSO

    <Flags> Public Enum ADXRibbons : None = 0 : End Enum
    Public Enum ADXRibbonXControlSize : Large = 1 : End Enum
    Public Enum ADXOfficeHostApp : ohaExcel : End Enum
    Public Interface IRibbonControl
    End Interface

    ' The module Office loads. A host calls Connect; the ribbon is the ADXRibbonTab components of GetContainer().
    Public Class ADXAddinModule
        Inherits Component

        Public Property HostApplication As Object
        Public Property AddinName As String
        Public Property Description As String
        Public Property Images As ImageList
        Public Property SupportedApps As ADXOfficeHostApp
        Public Event AddinInitialize(sender As Object, e As EventArgs)

        ' What the host does when it loads the add-in: hand itself in, then AddinInitialize.
        Public Sub Connect(host As Object)
            HostApplication = host
            RaiseEvent AddinInitialize(Me, EventArgs.Empty)
        End Sub

        ' Modules override this with the container their controls were created in.
        Public Overridable Function GetContainer() As IContainer
            Return Nothing
        End Function

        ' Nothing is installed into a real Office here, so nothing to remove.
        Public Overridable Sub UninstallControls()
        End Sub

        ' No COM registration here.
        Public Shared Sub ADXRegister(t As Type)
        End Sub

        ''' <summary>
        ''' The empty body here leaves any registration in place, unlike Add-in Express, where this
        ''' call unregisters the add-in from COM and Office.
        ''' </summary>
        Public Shared Sub ADXUnregister(t As Type)
        End Sub
    End Class

    Public MustInherit Class ADXRibbonControl
        Inherits Component
        Implements IRibbonControl

        Protected Sub New(container As IContainer)
            container.Add(Me)
        End Sub

        Public Property Id As String
        Public Property Caption As String
        Public Property Ribbons As ADXRibbons
        Public Property Visible As Boolean = True
        Public Property ImageMso As String
        Public Property ImageTransparentColor As Color
        Public Property Image As Integer = -1
        Public Property ImageList As ImageList
    End Class

    Public Class ADXRibbonTab
        Inherits ADXRibbonControl
        Public Sub New(container As IContainer)
            MyBase.New(container)
        End Sub
        Public Property KeyTip As String
        Public ReadOnly Property Controls As New List(Of ADXRibbonControl)
    End Class

    Public Class ADXRibbonGroup
        Inherits ADXRibbonControl
        Public Sub New(container As IContainer)
            MyBase.New(container)
        End Sub
        Public Property KeyTip As String
        Public Property ScreenTip As String
        Public Property SuperTip As String
        Public ReadOnly Property Controls As New List(Of ADXRibbonControl)
    End Class

    Public Class ADXRibbonButton
        Inherits ADXRibbonControl
        Public Sub New(container As IContainer)
            MyBase.New(container)
        End Sub
        Public Property Size As ADXRibbonXControlSize
        Public Property Pressed As Boolean
        Public Property Description As String
        Public Event OnClick(sender As Object, control As IRibbonControl, pressed As Boolean)

        Public ReadOnly Property AsRibbonButton As ADXRibbonButton
            Get
                Return Me
            End Get
        End Property

        ' What Office does when the button is clicked.
        Public Sub PerformClick()
            RaiseEvent OnClick(Me, Me, Pressed)
        End Sub
    End Class

    Public Class ADXRibbonLabel
        Inherits ADXRibbonControl
        Public Sub New(container As IContainer)
            MyBase.New(container)
        End Sub
    End Class

    Public Class ADXRibbonSeparator
        Inherits ADXRibbonControl
        Public Sub New(container As IContainer)
            MyBase.New(container)
        End Sub
    End Class

    Public Class ADXRibbonBox
        Inherits ADXRibbonControl
        Public Sub New(container As IContainer)
            MyBase.New(container)
        End Sub
    End Class

    Public Class ADXRibbonButtonGroup
        Inherits ADXRibbonControl
        Public Sub New(container As IContainer)
            MyBase.New(container)
        End Sub
    End Class

    Public Class ADXRibbonComboBox
        Inherits ADXRibbonControl
        Public Sub New(container As IContainer)
            MyBase.New(container)
        End Sub
        Public Property SizeString As String
        Public Property Text As String
        Public ReadOnly Property Items As New List(Of ADXRibbonItem)
    End Class

    Public Class ADXRibbonItem
        Inherits ADXRibbonControl
        Public Sub New(container As IContainer)
            MyBase.New(container)
        End Sub
    End Class

End Namespace
