Imports System.Runtime.InteropServices

Namespace POS.Fakt32.Client
    ''' <summary>
    ''' Liefert die Objekt - Getter / Setter, so wie Methoden.
    ''' Haupt - Interface ist ein eingebetteter Windows Dienst und ist Creatable und Exposed => Kapselt somit die Interfaces
    ''' </summary>
    ''' <remarks>Symguid: {8372A6C5-D370-4B98-8FE1-AD9CEA13EAC1}</remarks>
    <ComVisible(True)>
    Public Interface IPOSClient32
        ''' <summary>
        ''' Erlaubt das Aufrufen von Methoden, welche als MethodName in der ServiceMappingList mitgegeben werden.
        ''' </summary>
        ''' <param name="MethodPath">Frei wählbarer Methoden - Key</param>
        ''' <param name="ParametersCount">Anzahl mitzugebender Parameter</param>
        ''' <param name="Parameters">Parameter, welche an die aufgerufene Methode weitergereicht werden.</param>
        ''' <returns>Gibt das Ergebnis zurück, welches von der aufgerufenen Methode zurückgegeben wird.</returns>
        ''' <remarks>Die Parameter werden als Objekt - Array an die Methode weitergegeben und diese erhält die Daten "by ref" überstellt, d.h. die Daten kommen verändert 
        ''' wieder zurück. (z.B. wie bei der Methoden, welche in dieser .NET - Objektinstanz im ServiceAdapter aufgerufen werden können.</remarks>
        Function MethodInvoke32(ByVal MethodPath As String, ByVal ParametersCount As Short,
                          ByRef Parameters() As [Object]) As [Object]

        ''' <summary>
        ''' Setzt Werte in verschiedene Settings oder in Objekte innerhalb des mobilen Clients.
        ''' </summary>
        ''' <param name="PropertyPath">Frei wählbarer Objekt - Properties - Key</param>
        ''' <param name="PropertyValue">Wert, welcher zugeordnet wird.</param>
        ''' <remarks></remarks>
        Sub SetValue(ByVal PropertyPath As String, ByVal PropertyValue As Object)

        ''' <summary>
        ''' Ruft gewisse Werte eines Settings oder eines Objektes ab.
        ''' </summary>
        ''' <param name="PropertyPath">Frei wählbarer Objekt - Properties - Key.</param>
        ''' <returns>Rückgabedaten aus Objekt - Child / Property.</returns>
        ''' <remarks></remarks>
        Function GetValue(ByVal PropertyPath As String) As [Object]

        ''' <summary>
        ''' Declared As Object, so COM callers receive a VARIANT and must bind late to whatever is
        ''' assigned, with no compile-time type check. This interface is ComVisible, so renaming,
        ''' removing or reordering its members changes what existing COM clients bind to.
        ''' MethodInvoke32 takes its parameter array ByRef, so changes the invoked method makes to
        ''' the elements reach the caller.
        ''' </summary>
        Property POSTouch As Object

    End Interface
End Namespace
