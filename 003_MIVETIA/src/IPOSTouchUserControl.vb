Imports System.Runtime.InteropServices
Imports MIVETIA.POS.Fakt32.Client

''' <summary>
''' Schnittstelle für alle 32 bit User Controls
''' </summary>
<ComVisible(True)> _
Public Interface IPOSTouchUserControl

	''' <summary>
	''' POS Client (Zugriff auf den Server)
	''' </summary>
	''' <remarks>Um auf dem Server zugreifen zu können</remarks>
	ReadOnly Property POSClient As IPOSClient32

	''' <summary>
	''' Fensteraufbau einleiten...
	''' </summary>
	''' <param name="TabletModus">0 = Track, 1 = Tablet, 2 = Smartphone</param>
	Sub Initialize(TabletModus As Integer)

	''' <summary>
	''' Wechsel des TabletModus
	''' </summary>
	''' <param name="TabletModus">0 = Track, 1 = Tablet, 2 = Smartphone</param>
	Sub ChangeModus(TabletModus As Integer)

End Interface
