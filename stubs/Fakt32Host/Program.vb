' Stand-in for Fakt32, the VB6 host program, which is not rebuilt. It does the host's part: it creates
' the components as the host does through COM (CreateObject by ProgId or full name, late bound) and
' offers one typed command per job: the Public Subs of HostCommands, one file per part.
' Usage: mono Fakt32Host.exe <command> [arguments]
Module Program

    Function Main(args As String()) As Integer
        Dim flags = BindingFlags.Public Or BindingFlags.Static Or BindingFlags.IgnoreCase
        Dim command = If(args.Length = 0, Nothing, GetType(HostCommands).GetMethod(args(0), flags))
        If command Is Nothing Then
            Console.WriteLine("commands: " & String.Join(", ", GetType(HostCommands).GetMethods(flags).
                              Where(Function(m) m.DeclaringType Is GetType(HostCommands)).Select(Function(m) m.Name)))
            Return 2
        End If
        Try
            command.Invoke(Nothing, New Object() {args.Skip(1).ToArray()})
            Return 0
        Catch ex As TargetInvocationException
            Console.WriteLine("error: " & ex.InnerException.ToString())
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' There is no COM here: the class whose ProgId or full name fits, from the assemblies beside the host.
    ''' </summary>
    Public Function CreateObject(progId As String) As Object
        For Each file In IO.Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll")
            Try
                Assembly.LoadFrom(file)
            Catch ex As BadImageFormatException
            End Try
        Next
        For Each asm In AppDomain.CurrentDomain.GetAssemblies()
            Dim types As Type()
            Try
                types = asm.GetTypes()
            Catch ex As ReflectionTypeLoadException
                types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray()
            End Try
            For Each t In types
                Dim progIdAttribute = t.GetCustomAttribute(Of Runtime.InteropServices.ProgIdAttribute)()
                If String.Equals(t.FullName, progId, StringComparison.OrdinalIgnoreCase) OrElse
                   (progIdAttribute IsNot Nothing AndAlso String.Equals(progIdAttribute.Value, progId, StringComparison.OrdinalIgnoreCase)) Then
                    Return Activator.CreateInstance(t)
                End If
            Next
        Next
        Throw New TypeLoadException("no class for " & progId)
    End Function

End Module

''' <summary>
''' One Public Sub (args As String()) per job; each part adds its commands in a file of its own.
''' </summary>
Partial Public Module HostCommands
End Module
