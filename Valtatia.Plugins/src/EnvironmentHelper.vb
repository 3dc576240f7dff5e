Option Compare Text

Imports System.Reflection
Imports System.Diagnostics

Public Class EnvironmentHelper

    Public Shared Function IsDebug() As Boolean

        Dim Attribute As DebuggableAttribute
        ' Checks the assembly holding this class; Value is Object, so Length and indexing below
        ' bind late.
        Dim Value As Object =
            Assembly.GetExecutingAssembly().
            GetCustomAttributes(GetType(DebuggableAttribute),
            False)

        If Value.Length > 0 Then
            Attribute = TryCast(Value(0), DebuggableAttribute)
            If Attribute IsNot Nothing Then
                ' Disabled JIT optimization marks a debug build; no attribute means False.
                Return Attribute.IsJITOptimizerDisabled
            End If
        End If
        Return False

    End Function
End Class
