' Field attribute holding an integer event code, taken from the first constructor argument; at
' least one argument is required.
Imports System

Namespace POS.Fakt32.Client
    <AttributeUsage(AttributeTargets.Field)>
    Public Class EventDataTypeAttribute
        Inherits Attribute

        Public EventType As Integer

        Public Sub New(ParamArray afToggles() As Integer)
            MyBase.New
            EventType = afToggles(0)
        End Sub

    End Class
End Namespace
