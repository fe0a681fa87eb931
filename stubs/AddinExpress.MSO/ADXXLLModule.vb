' Stand-in for the AddinExpress.MSO XLL bridge, which no registry serves. It holds only the members
' that XLLModule.vb uses; the Excel stand-in (stubs/ExcelHost) does the host's part through them.
Imports System.ComponentModel

Namespace AddinExpress.MSO

    Public Class ADXXLLModule
        Inherits Component

        ''' <summary>The module types that RegisterXLLInternal recorded, for the host to create.</summary>
        Public Shared ReadOnly RegisteredTypes As New List(Of Type)

        Private Shared current As ADXXLLModule

        Public Sub New()
            current = Me
        End Sub

        ''' <summary>The module the host created last.</summary>
        Public Shared ReadOnly Property CurrentInstance() As ADXXLLModule
            Get
                Return current
            End Get
        End Property

        Public Property AddinName() As String

        ''' <summary>Set by the host while its Insert Function wizard is open.</summary>
        Public Property IsInFunctionWizard() As Boolean

        ''' <summary>Set by the host to itself.</summary>
        Public Property HostApplication() As Object

        ''' <summary>Where the module's function categories are; the host looks for them here.</summary>
        Public Overridable Function GetContainer() As IContainer
            Return Nothing
        End Function

        Public Shared Sub RegisterXLLInternal(ByVal t As Type)
            If Not RegisteredTypes.Contains(t) Then RegisteredTypes.Add(t)
        End Sub

        Public Shared Sub UnregisterXLLInternal(ByVal t As Type)
            RegisteredTypes.Remove(t)
        End Sub
    End Class

    Public Class ADXExcelFunctionCategory
        Inherits Component

        Public Sub New(ByVal container As IContainer)
            container.Add(Me)
        End Sub

        Public Property CategoryName() As String
        Public ReadOnly Property FunctionDescriptors() As New List(Of ADXExcelFunctionDescriptor)
    End Class

    Public Class ADXExcelFunctionDescriptor
        Inherits Component

        Public Sub New(ByVal container As IContainer)
            container.Add(Me)
        End Sub

        Public Property FunctionName() As String
        Public Property Description() As String
        Public ReadOnly Property ParameterDescriptors() As New List(Of ADXExcelParameterDescriptor)
    End Class

    Public Class ADXExcelParameterDescriptor
        Inherits Component

        Public Sub New(ByVal container As IContainer)
            container.Add(Me)
        End Sub

        Public Property ParameterName() As String
        Public Property Description() As String
        Public Property AcceptAsArray() As Boolean
    End Class

End Namespace
