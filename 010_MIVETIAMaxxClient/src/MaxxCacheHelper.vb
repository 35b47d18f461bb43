Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports MIVETIA.MaxxClient.Document

<Guid("21616651-F5B0-4ADF-86FC-009B20D3BBB9"), _
ClassInterface(ClassInterfaceType.AutoDual), _
ComVisible(True)>
Public NotInheritable Class MaxxCacheHelper
    ''' <summary>
    ''' First clears document temp data for the MaxxFiBu program key only, then resets the shared
    ''' cache.
    ''' </summary>
    Public sub ClearMaxxCache()
        DocumentCache.ClearTempData(DataContracts.ProgramKey.MaxxFiBu)
        Caching.Cache.Reset
    End sub
End Class
