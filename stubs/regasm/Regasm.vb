' Stand-in for regasm, the COM registration tool: it loads a driver assembly and calls its
' ComRegisterFunction methods, or with /u its ComUnregisterFunction ones, with their type.
' Usage: regasm [/u] driver.dll
Imports System.Reflection
Imports System.Runtime.InteropServices

Public Module Regasm
    Public Function Main(args As String()) As Integer
        Dim attribute As Type = If(args.Contains("/u"), GetType(ComUnregisterFunctionAttribute), GetType(ComRegisterFunctionAttribute))
        For Each exported As Type In Assembly.LoadFrom(args.Last()).GetExportedTypes()
            For Each method As MethodInfo In exported.GetMethods(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static)
                If method.IsDefined(attribute, False) Then
                    method.Invoke(Nothing, {exported})
                    Console.WriteLine(method.Name & " called for " & exported.FullName)
                End If
            Next
        Next
        Return 0
    End Function
End Module
