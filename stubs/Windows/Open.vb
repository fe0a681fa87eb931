' Stand-in for Windows' explorer.exe and notepad.exe: the scripts of those names beside this
' folder's project, which the start command puts first on PATH, run it. It shows what it was asked
' to open: a folder's listing or a file's text.
Imports System.IO

Module Open
    Function Main(ByVal args As String()) As Integer
        Dim target As String = String.Join(" ", args)
        Console.WriteLine("{0} opens {1}", AppDomain.CurrentDomain.FriendlyName, target)
        If Directory.Exists(target) Then
            For Each entry As String In Directory.GetFileSystemEntries(target)
                Console.WriteLine(Path.GetFileName(entry))
            Next
        ElseIf File.Exists(target) Then
            Console.WriteLine(File.ReadAllText(target))
        Else
            Console.WriteLine("not found")
            Return 1
        End If
        Return 0
    End Function
End Module
