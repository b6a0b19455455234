' Keeps three shared GCHandles for buffers pinned by fm_felica's timer; FreeHandle frees only
' those still allocated, so a repeated call does nothing.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices

Module Module3
	Public Class HandleContainer
		Public Shared gchSystemCode As GCHandle
		Public Shared gchCardIdm As GCHandle
		Public Shared gchCardPmm As GCHandle
		
		Public Shared Sub FreeHandle()
			If gchSystemCode.IsAllocated Then
				gchSystemCode.Free()
			End If
			If gchCardIdm.IsAllocated Then
				gchCardIdm.Free()
			End If
			If gchCardPmm.IsAllocated Then
				gchCardPmm.Free()
			End If
		End Sub
	End Class
End Module
