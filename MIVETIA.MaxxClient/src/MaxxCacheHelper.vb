Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports MIVETIA.MaxxClient.Document

<Guid("21616651-F5B0-4ADF-86FC-009B20D3BBB9"), _
ClassInterface(ClassInterfaceType.AutoDual), _
ComVisible(True)>
Public NotInheritable Class MaxxCacheHelper
    ''' <summary>
    ''' First clears the document temp data of the host's program key, where the list caches its
    ''' documents, then resets the shared cache.
    ''' </summary>
    Public sub ClearMaxxCache()
        DocumentCache.ClearTempData(Data.DataAccess32.ProgrammKey)
        Caching.Cache.Reset
    End sub
End Class
