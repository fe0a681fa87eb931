Option Explicit On
Imports System.Windows.Forms
Imports System.IO
Imports System.Reflection

''' <summary>
''' The Excel add-in module. Its designer-built descriptors declare the worksheet functions Excel
''' shows under one category, and the nested XLLContainer holds the Shared methods that run when a
''' cell calls them.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> _
Public Class XLLModule
  Inherits AddinExpress.MSO.ADXXLLModule

#Region "Designer"
  ''' <summary>
  ''' Each function descriptor lists its parameter descriptors in the order they are added in
  ''' InitializeComponent, and that order is the argument order Excel passes to the matching
  ''' container method.
  ''' </summary>
  Friend WithEvents AdxExcelFunctionCategory1 As AddinExpress.MSO.ADXExcelFunctionCategory
  Friend WithEvents AdxExcelFunctionDescriptor4 As AddinExpress.MSO.ADXExcelFunctionDescriptor
  Friend WithEvents AdxExcelParameterDescriptor1 As AddinExpress.MSO.ADXExcelParameterDescriptor
  Friend WithEvents AdxExcelParameterDescriptor2 As AddinExpress.MSO.ADXExcelParameterDescriptor
  Friend WithEvents AdxExcelParameterDescriptor3 As AddinExpress.MSO.ADXExcelParameterDescriptor
  Friend WithEvents AdxExcelFunctionDescriptor1 As AddinExpress.MSO.ADXExcelFunctionDescriptor
  Friend WithEvents AdxExcelFunctionDescriptor2 As AddinExpress.MSO.ADXExcelFunctionDescriptor
  Friend WithEvents AdxExcelFunctionDescriptor3 As AddinExpress.MSO.ADXExcelFunctionDescriptor
  Friend WithEvents AdxExcelParameterDescriptor4 As AddinExpress.MSO.ADXExcelParameterDescriptor
  Friend WithEvents AdxExcelParameterDescriptor9 As AddinExpress.MSO.ADXExcelParameterDescriptor
  Friend WithEvents AdxExcelParameterDescriptor11 As AddinExpress.MSO.ADXExcelParameterDescriptor
  Friend WithEvents AdxExcelFunctionDescriptor5 As AddinExpress.MSO.ADXExcelFunctionDescriptor
  Friend WithEvents AdxExcelParameterDescriptor10 As AddinExpress.MSO.ADXExcelParameterDescriptor
  Friend WithEvents AdxExcelParameterDescriptor5 As AddinExpress.MSO.ADXExcelParameterDescriptor
  Friend WithEvents AdxExcelParameterDescriptor6 As AddinExpress.MSO.ADXExcelParameterDescriptor
  Friend WithEvents AdxExcelParameterDescriptor7 As AddinExpress.MSO.ADXExcelParameterDescriptor
  Friend WithEvents AdxExcelParameterDescriptor8 As AddinExpress.MSO.ADXExcelParameterDescriptor
  ''' <summary>
  ''' This container owns every descriptor created in InitializeComponent, since each one is
  ''' constructed with it.
  ''' </summary>
  Private components As System.ComponentModel.IContainer

  Private Sub InitializeComponent()
    Me.components = New System.ComponentModel.Container
    Me.AdxExcelFunctionCategory1 = New AddinExpress.MSO.ADXExcelFunctionCategory(Me.components)
    Me.AdxExcelFunctionDescriptor4 = New AddinExpress.MSO.ADXExcelFunctionDescriptor(Me.components)
    Me.AdxExcelParameterDescriptor1 = New AddinExpress.MSO.ADXExcelParameterDescriptor(Me.components)
    Me.AdxExcelParameterDescriptor2 = New AddinExpress.MSO.ADXExcelParameterDescriptor(Me.components)
    Me.AdxExcelParameterDescriptor3 = New AddinExpress.MSO.ADXExcelParameterDescriptor(Me.components)
    Me.AdxExcelParameterDescriptor4 = New AddinExpress.MSO.ADXExcelParameterDescriptor(Me.components)
    Me.AdxExcelFunctionDescriptor1 = New AddinExpress.MSO.ADXExcelFunctionDescriptor(Me.components)
    Me.AdxExcelParameterDescriptor9 = New AddinExpress.MSO.ADXExcelParameterDescriptor(Me.components)
    Me.AdxExcelFunctionDescriptor2 = New AddinExpress.MSO.ADXExcelFunctionDescriptor(Me.components)
    Me.AdxExcelFunctionDescriptor3 = New AddinExpress.MSO.ADXExcelFunctionDescriptor(Me.components)
    Me.AdxExcelParameterDescriptor11 = New AddinExpress.MSO.ADXExcelParameterDescriptor(Me.components)
    Me.AdxExcelFunctionDescriptor5 = New AddinExpress.MSO.ADXExcelFunctionDescriptor(Me.components)
    Me.AdxExcelParameterDescriptor10 = New AddinExpress.MSO.ADXExcelParameterDescriptor(Me.components)
    Me.AdxExcelParameterDescriptor5 = New AddinExpress.MSO.ADXExcelParameterDescriptor(Me.components)
    Me.AdxExcelParameterDescriptor6 = New AddinExpress.MSO.ADXExcelParameterDescriptor(Me.components)
    Me.AdxExcelParameterDescriptor7 = New AddinExpress.MSO.ADXExcelParameterDescriptor(Me.components)
    Me.AdxExcelParameterDescriptor8 = New AddinExpress.MSO.ADXExcelParameterDescriptor(Me.components)
    '
    'AdxExcelFunctionCategory1
    '
    Me.AdxExcelFunctionCategory1.CategoryName = "Excel Ignite"
    Me.AdxExcelFunctionCategory1.FunctionDescriptors.Add(Me.AdxExcelFunctionDescriptor4)
    Me.AdxExcelFunctionCategory1.FunctionDescriptors.Add(Me.AdxExcelFunctionDescriptor1)
    Me.AdxExcelFunctionCategory1.FunctionDescriptors.Add(Me.AdxExcelFunctionDescriptor2)
    Me.AdxExcelFunctionCategory1.FunctionDescriptors.Add(Me.AdxExcelFunctionDescriptor3)
    Me.AdxExcelFunctionCategory1.FunctionDescriptors.Add(Me.AdxExcelFunctionDescriptor5)
    '
    'AdxExcelFunctionDescriptor4
    '
    Me.AdxExcelFunctionDescriptor4.Description = "The main function to retrieve data from internet APIs into Excel"
    Me.AdxExcelFunctionDescriptor4.FunctionName = "Ignite"
    Me.AdxExcelFunctionDescriptor4.ParameterDescriptors.Add(Me.AdxExcelParameterDescriptor1)
    Me.AdxExcelFunctionDescriptor4.ParameterDescriptors.Add(Me.AdxExcelParameterDescriptor2)
    Me.AdxExcelFunctionDescriptor4.ParameterDescriptors.Add(Me.AdxExcelParameterDescriptor3)
    Me.AdxExcelFunctionDescriptor4.ParameterDescriptors.Add(Me.AdxExcelParameterDescriptor4)
    Me.AdxExcelFunctionDescriptor4.ParameterDescriptors.Add(Me.AdxExcelParameterDescriptor5)
    Me.AdxExcelFunctionDescriptor4.ParameterDescriptors.Add(Me.AdxExcelParameterDescriptor6)
    Me.AdxExcelFunctionDescriptor4.ParameterDescriptors.Add(Me.AdxExcelParameterDescriptor7)
    Me.AdxExcelFunctionDescriptor4.ParameterDescriptors.Add(Me.AdxExcelParameterDescriptor8)
    '
    'AdxExcelParameterDescriptor1
    '
    Me.AdxExcelParameterDescriptor1.AcceptAsArray = False
    Me.AdxExcelParameterDescriptor1.Description = "The source of the function, this usually refers to the web site that offers the A" & _
        "PI"
    Me.AdxExcelParameterDescriptor1.ParameterName = "Source"
    '
    'AdxExcelParameterDescriptor2
    '
    Me.AdxExcelParameterDescriptor2.AcceptAsArray = False
    Me.AdxExcelParameterDescriptor2.Description = "This the function name you use to retreieve data"
    Me.AdxExcelParameterDescriptor2.ParameterName = "Function_Name"
    '
    'AdxExcelParameterDescriptor3
    '
    Me.AdxExcelParameterDescriptor3.AcceptAsArray = False
    Me.AdxExcelParameterDescriptor3.Description = "The output you want to display from the API"
    Me.AdxExcelParameterDescriptor3.ParameterName = "Output"
    '
    'AdxExcelParameterDescriptor4
    '
    Me.AdxExcelParameterDescriptor4.AcceptAsArray = False
    Me.AdxExcelParameterDescriptor4.Description = "Input 1, depending on the function"
    Me.AdxExcelParameterDescriptor4.ParameterName = "Input1"
    '
    'AdxExcelFunctionDescriptor1
    '
    Me.AdxExcelFunctionDescriptor1.Description = "Open help page on Excel Ignite"
    Me.AdxExcelFunctionDescriptor1.FunctionName = "Ignite_Help"
    Me.AdxExcelFunctionDescriptor1.ParameterDescriptors.Add(Me.AdxExcelParameterDescriptor9)
    '
    'AdxExcelParameterDescriptor9
    '
    Me.AdxExcelParameterDescriptor9.AcceptAsArray = False
    Me.AdxExcelParameterDescriptor9.Description = "Source of the API, such as amazon, google"
    Me.AdxExcelParameterDescriptor9.ParameterName = "source"
    '
    'AdxExcelFunctionDescriptor2
    '
    Me.AdxExcelFunctionDescriptor2.Description = "About the Excel Ignite"
    Me.AdxExcelFunctionDescriptor2.FunctionName = "Ignite_About"
    '
    'AdxExcelFunctionDescriptor3
    '
    Me.AdxExcelFunctionDescriptor3.Description = "Browse Configuration Files"
    Me.AdxExcelFunctionDescriptor3.FunctionName = "Ignite_Browse"
    Me.AdxExcelFunctionDescriptor3.ParameterDescriptors.Add(Me.AdxExcelParameterDescriptor11)
    '
    'AdxExcelParameterDescriptor11
    '
    Me.AdxExcelParameterDescriptor11.AcceptAsArray = False
    Me.AdxExcelParameterDescriptor11.Description = "Source of the API, such as amazon, google"
    Me.AdxExcelParameterDescriptor11.ParameterName = "source"
    '
    'AdxExcelFunctionDescriptor5
    '
    Me.AdxExcelFunctionDescriptor5.Description = "Update source file from welleto"
    Me.AdxExcelFunctionDescriptor5.FunctionName = "Ignite_Update"
    Me.AdxExcelFunctionDescriptor5.ParameterDescriptors.Add(Me.AdxExcelParameterDescriptor10)
    '
    'AdxExcelParameterDescriptor10
    '
    Me.AdxExcelParameterDescriptor10.AcceptAsArray = False
    Me.AdxExcelParameterDescriptor10.Description = "Name of the source file"
    Me.AdxExcelParameterDescriptor10.ParameterName = "src"
    '
    'AdxExcelParameterDescriptor5
    '
    Me.AdxExcelParameterDescriptor5.AcceptAsArray = False
    Me.AdxExcelParameterDescriptor5.Description = "Input 2, depending on the function"
    Me.AdxExcelParameterDescriptor5.ParameterName = "Input2"
    '
    'AdxExcelParameterDescriptor6
    '
    Me.AdxExcelParameterDescriptor6.AcceptAsArray = False
    Me.AdxExcelParameterDescriptor6.Description = "Input 3, depending on the function"
    Me.AdxExcelParameterDescriptor6.ParameterName = "Input3"
    '
    'AdxExcelParameterDescriptor7
    '
    Me.AdxExcelParameterDescriptor7.AcceptAsArray = False
    Me.AdxExcelParameterDescriptor7.Description = "Input 4, depending on the function"
    Me.AdxExcelParameterDescriptor7.ParameterName = "Input4"
    '
    'AdxExcelParameterDescriptor8
    '
    Me.AdxExcelParameterDescriptor8.AcceptAsArray = False
    Me.AdxExcelParameterDescriptor8.Description = "Input 5, depending on the function"
    Me.AdxExcelParameterDescriptor8.ParameterName = "Input5"
    '
    'XLLModule
    '
    Me.AddinName = "Excel_Ignite"

  End Sub

  ''' <summary>
  ''' If the container has not been built yet, it is created here, so the caller always receives one
  ''' and never Nothing.
  ''' </summary>
  Public Overrides Function GetContainer() As System.ComponentModel.IContainer
    If components Is Nothing Then
      components = New System.ComponentModel.Container
    End If
    Return components
  End Function

  ''' <summary>
  ''' Runs during COM registration of the assembly and hands the type to the base class's internal
  ''' registration.
  ''' </summary>
  <System.Runtime.InteropServices.ComRegisterFunction()> _
Public Shared Sub RegisterXLL(ByVal t As Type)
    RegisterXLLInternal(t)
  End Sub

  ''' <summary>
  ''' Runs during COM unregistration and mirrors RegisterXLL.
  ''' </summary>
  <System.Runtime.InteropServices.ComUnregisterFunction()> _
  Public Shared Sub UnregisterXLL(ByVal t As Type)
    UnregisterXLLInternal(t)
  End Sub

#End Region

  ''' <summary>
  ''' Visual styles are enabled before the designer setup, so the forms and message boxes this
  ''' module shows afterwards, such as the one in Ignite_About, use them.
  ''' </summary>
  Public Sub New()

    MyBase.New()

    'This call is required by the Component Designer.
    Application.EnableVisualStyles()
    InitializeComponent()

    'Add any initialization after the InitializeComponent() call
  End Sub
  ''' <summary>
  ''' This shadows the base property so that callers get the typed module.
  ''' </summary>
  Public Shared Shadows ReadOnly Property CurrentInstance() As Global.Excel_Ignite.XLLModule
    Get
      ' CType returns Nothing when the base instance is Nothing, and throws InvalidCastException
      ' if that instance is some other module type.
      Return CType(AddinExpress.MSO.ADXXLLModule.CurrentInstance, XLLModule)
    End Get
  End Property
  ''' <summary>
  ''' Returns the host as Excel's application interface, so callers can use the Excel object model
  ''' directly.
  ''' </summary>
  Public ReadOnly Property ExcelApp() As Microsoft.Office.Interop.Excel._Application
    Get
      Return CType(Me.HostApplication, Microsoft.Office.Interop.Excel._Application)
    End Get
  End Property
  ''' <summary>
  ''' The method names and parameter order here must match the FunctionName and ParameterDescriptors
  ''' set in InitializeComponent.
  ''' </summary>
  Friend Class XLLContainer

    ''' <summary>
    ''' Gives the Shared worksheet methods access to the running module instance, which Ignite uses
    ''' to read IsInFunctionWizard.
    ''' </summary>
    Friend Shared ReadOnly Property _Module() As Global.Excel_Ignite.XLLModule
      Get
        Return CType(AddinExpress.MSO.ADXXLLModule.CurrentInstance, XLLModule)
      End Get
    End Property

    ''' <summary>
    ''' Any value returned here becomes the cell's value, whether it is a result, an error text or
    ''' an empty string.
    ''' </summary>
    Public Shared Function Ignite(ByVal Source As String, ByVal Function_Name As String, ByVal Output As String, Optional ByVal Input1 As String = "", Optional ByVal Input2 As String = "", Optional ByVal Input3 As String = "", Optional ByVal Input4 As String = "", Optional ByVal Input5 As String = "") As Object


      Try


        Dim baseDir As String = System.AppDomain.CurrentDomain.BaseDirectory
        ' The array has five slots, 0 to 4, for Input1 to Input5 in order.
        Dim input(4) As String
        input(0) = Input1
        input(1) = Input2
        input(2) = Input3
        input(3) = Input4
        input(4) = Input5
        ' Both objects are passed to loadSource, and later code reads source, endpoint and
        ' description from them, so dispatch depends on what loading puts there.
        Dim igniter As New ignite
        Dim igniterFunc As New igniteFunc
        Dim inWizard As Boolean = _Module.IsInFunctionWizard
        ' For example, Source "google" gives baseDir & "configs\google.xml".
        Dim configFile As String = baseDir & "configs\" + Source + ".xml"
        ' Source comes straight from the cell, so the file name is rejected unless it lands inside
        ' the configs folder.
        If Not IsInsideFolder(baseDir & "configs", configFile) Then
          Return "Invalid source: " & Source
        End If
        Dim message As String = loadSource(configFile, Function_Name, igniterFunc, igniter, inWizard, Source)

        ' A non-empty message from loading the config becomes the cell value.
        If message <> "" Then
          Return message
        End If

        ' While the Function Wizard is open, the function returns after the config is loaded and
        ' before any request is run.
        If inWizard Then
          Return ""
        End If

        Dim result As String
        ' Output "help" in any letter case returns the function's description without calling the
        ' API.
        If Output.ToUpper = "HELP" Then
          result = igniterFunc.description
        Else
          ' Managed Amazon and Bing endpoints use their own runners. Every other source and
          ' endpoint goes through runFunction.
          If igniter.source.ToUpper = "AMAZON" And igniterFunc.endpoint.ToUpper = "MANAGED" Then
            result = runManagedAmazon(igniterFunc, Output, input)
          ElseIf igniter.source.ToUpper = "BING" And igniterFunc.endpoint.ToUpper = "MANAGED" Then
            result = runManagedBing(igniterFunc, Output, input)
          Else
            result = runFunction(igniterFunc, Output, input)
          End If

          igniter = Nothing
          igniterFunc = Nothing
        End If

        Return result
      Catch e As Exception
        ' Every failure, including a bad config or a failed request, shows up as its exception
        ' message in the cell rather than as an Excel error.
        Return e.Message
      End Try

    End Function
    ''' <summary>
    ''' Opens the help page in the default browser. A non-empty source is added unencoded as a query
    ''' parameter, and the function returns "" so the cell stays blank.
    ''' </summary>
    Public Shared Function Ignite_Help(Optional ByVal source As String = "") As String
      If source = "" Then
        Process.Start("http://www.addin-help.example/ignite")
      Else
        Process.Start("http://www.addin-help.example/ignite/help?source=" + source)
      End If

      Return ""

    End Function

    Public Shared Function Ignite_Browse(Optional ByVal source As String = "") As String
      If source = "" Then
        ' The path is quoted so that a base directory containing spaces opens as one argument.
        Process.Start("explorer.exe", Chr(34) + System.AppDomain.CurrentDomain.BaseDirectory & "configs" + Chr(34))

      Else
        ' Built the same way as in Ignite, so one source name maps to the same config file in both
        ' functions.
        Dim configFile As String = System.AppDomain.CurrentDomain.BaseDirectory & "configs\" & source & ".xml"
        ' A source that resolves outside configs opens nothing and still returns "".
        If IsInsideFolder(System.AppDomain.CurrentDomain.BaseDirectory & "configs", configFile) Then
          Process.Start("notepad.exe", Chr(34) + configFile + Chr(34))
        End If
      End If
      Return ""

    End Function

    ''' <summary>
    ''' Both paths are made absolute first, so ".." segments in a source name are resolved before
    ''' the check. The trailing separator on the root stops a sibling folder such as "configs2" from
    ''' passing as a prefix match. Any path error, such as illegal characters, counts as outside.
    ''' </summary>
    Private Shared Function IsInsideFolder(ByVal baseDir As String, ByVal filePath As String) As Boolean
      Try
        ' For example, a baseDir of "C:\a\configs\" is trimmed to "C:\a\configs" and given one
        ' separator back, giving "C:\a\configs\". A filePath of "C:\a\configs\..\x.xml" resolves
        ' to "C:\a\x.xml", which fails the prefix test.
        Dim root As String = Path.GetFullPath(baseDir).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim full As String = Path.GetFullPath(filePath)
        Return full.StartsWith(root, StringComparison.OrdinalIgnoreCase)
      Catch ex As Exception
        Return False
      End Try
    End Function

    Public Shared Function Ignite_Update(Optional ByVal src As String = "") As String
      ' An empty src updates nothing.
      If src = "" Then

      Else
        ' Whatever getSourceFromRepo returns is discarded, and the cell still gets "".
        getSourceFromRepo(src)
      End If
      Return ""
    End Function
    Public Shared Function Ignite_About() As String
      ' The version shown is the executing assembly's version, so it matches the add-in DLL.
      MessageBox.Show("Your version of Excel Ignite is" & vbCrLf & _
                      Assembly.GetExecutingAssembly().GetName().Version.ToString(), "About Excel Ignite", MessageBoxButtons.OK)
      Return ""
    End Function

  End Class
End Class
