' Stand-in for Excel, which can't run here: a console program that does the host's part for the
' add-in and no more. It registers the add-in as regasm would, creates each registered module as
' the XLL bridge would, and then either lists the registered functions or evaluates one worksheet
' call and prints the cell's value. The add-in's folder is its base directory.
'   ExcelHost                                  lists the categories, functions and parameters
'   ExcelHost [--wizard] Function [arg ...]    prints the value of =Function(arg, ...); --wizard
'                                              calls it as if the Insert Function wizard were open
'   ExcelHost --unregister [...]               unregisters the add-in again after registering it,
'                                              as regasm /u would, then goes on as above
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports AddinExpress.MSO

Public Class ExcelHost
    Implements Microsoft.Office.Interop.Excel._Application

    Private ReadOnly modules As New List(Of ADXXLLModule)

    Public Sub New(ByVal addin As Assembly, Optional ByVal unregister As Boolean = False)
        CallComFunctions(addin, GetType(ComRegisterFunctionAttribute))
        If unregister Then CallComFunctions(addin, GetType(ComUnregisterFunctionAttribute))
        For Each t As Type In ADXXLLModule.RegisteredTypes
            Dim m As ADXXLLModule = CType(Activator.CreateInstance(t), ADXXLLModule)
            m.HostApplication = Me
            modules.Add(m)
        Next
    End Sub

    ''' <summary>Calls each of the add-in's static methods that carry the attribute, as regasm does.</summary>
    Private Shared Sub CallComFunctions(ByVal addin As Assembly, ByVal attribute As Type)
        For Each t As Type In addin.GetExportedTypes()
            For Each m As MethodInfo In t.GetMethods(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static)
                If m.IsDefined(attribute, False) Then m.Invoke(Nothing, New Object() {t})
            Next
        Next
    End Sub

    Public Function Categories(ByVal m As ADXXLLModule) As IEnumerable(Of ADXExcelFunctionCategory)
        Return m.GetContainer().Components.OfType(Of ADXExcelFunctionCategory)()
    End Function

    ''' <summary>
    ''' The cell's value for =name(args): the arguments go to the function's parameters in the
    ''' order of its descriptors, and those left out take the method's own defaults.
    ''' </summary>
    Public Function Evaluate(ByVal name As String, ByVal args As String(), Optional ByVal wizard As Boolean = False) As Object
        For Each m As ADXXLLModule In modules
            For Each f As ADXExcelFunctionDescriptor In Categories(m).SelectMany(Function(c) c.FunctionDescriptors)
                If String.Equals(f.FunctionName, name, StringComparison.OrdinalIgnoreCase) Then
                    Dim method As MethodInfo = m.GetType().GetNestedType("XLLContainer", BindingFlags.NonPublic Or BindingFlags.Public).GetMethod(f.FunctionName)
                    Dim values(f.ParameterDescriptors.Count - 1) As Object
                    For i As Integer = 0 To values.Length - 1
                        values(i) = If(i < args.Length, CObj(args(i)), Type.Missing)
                    Next
                    m.IsInFunctionWizard = wizard
                    Try
                        Return method.Invoke(Nothing, values)
                    Catch ex As TargetInvocationException
                        Return "#VALUE! " & ex.InnerException.Message
                    End Try
                End If
            Next
        Next
        Return "#NAME?"
    End Function

    <STAThread>
    Public Shared Sub Main(ByVal args As String())
        Dim unregister As Boolean = args.Length > 0 AndAlso args(0) = "--unregister"
        If unregister Then args = args.Skip(1).ToArray()
        Dim host As New ExcelHost(Assembly.Load("ExcelIgnite"), unregister)
        Dim wizard As Boolean = args.Length > 0 AndAlso args(0) = "--wizard"
        If wizard Then args = args.Skip(1).ToArray()
        If args.Length > 0 Then
            Console.WriteLine(host.Evaluate(args(0), args.Skip(1).ToArray(), wizard))
            Return
        End If
        For Each m As ADXXLLModule In host.modules
            For Each c As ADXExcelFunctionCategory In host.Categories(m)
                Console.WriteLine(c.CategoryName)
                For Each f As ADXExcelFunctionDescriptor In c.FunctionDescriptors
                    Console.WriteLine("  {0}({1}): {2}", f.FunctionName, String.Join(", ", f.ParameterDescriptors.Select(Function(p) p.ParameterName)), f.Description)
                    For Each p As ADXExcelParameterDescriptor In f.ParameterDescriptors
                        Console.WriteLine("    {0}: {1}", p.ParameterName, p.Description)
                    Next
                Next
            Next
        Next
    End Sub
End Class
