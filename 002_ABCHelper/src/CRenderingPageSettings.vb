' Converts printer PageSettings into the page size, four hard margins as the page is oriented when
' printed, and the printer resolution. Every field stays 0 when no settings are given. In
' landscape the paper width and height swap and the printable area's height and width serve across
' and down. The right and bottom margins are what is left after the left or top margin and the
' printable extent: portrait paper 850 wide, printable width 800 and HardMarginX 25 give a right
' margin of 850 - 800 - 25 = 25.
Imports System
Imports System.Drawing.Printing

Public Class CRenderingPageSettings
	Public dWidth As Double
	Public dHeight As Double
	Public dHardMarginXLeft As Double
	Public dHardMarginXRight As Double
	Public dHardMarginYTop As Double
	Public dHardMarginYBottom As Double
	Public nResolutionX As Integer
	Public nResolutionY As Integer

	Public Sub New(ByRef pageSettings As PageSettings)
		dWidth = 0
		dHeight = 0
		dHardMarginXLeft = 0
		dHardMarginXRight = 0
		dHardMarginYTop = 0
		dHardMarginYBottom = 0
		nResolutionX = 0
		nResolutionY = 0
		If Not IsNothing(pageSettings) Then
			' Mono leaves PrintableArea empty; the whole paper then counts as printable.
			Dim rcPrintableArea As System.Drawing.RectangleF = pageSettings.PrintableArea
			If rcPrintableArea.IsEmpty Then rcPrintableArea = New System.Drawing.RectangleF(0, 0, pageSettings.PaperSize.Width, pageSettings.PaperSize.Height)
			If pageSettings.Landscape = True Then
				dWidth = pageSettings.PaperSize.Height
				dHeight = pageSettings.PaperSize.Width
				dHardMarginXLeft = pageSettings.HardMarginX
				dHardMarginXRight = dWidth - rcPrintableArea.Height - dHardMarginXLeft
				dHardMarginYTop = pageSettings.HardMarginY
				dHardMarginYBottom = dHeight - rcPrintableArea.Width - dHardMarginYTop
			Else
				dWidth = pageSettings.PaperSize.Width
				dHeight = pageSettings.PaperSize.Height
				dHardMarginXLeft = pageSettings.HardMarginX
				dHardMarginXRight = dWidth - rcPrintableArea.Width - dHardMarginXLeft
				dHardMarginYTop = pageSettings.HardMarginY
				dHardMarginYBottom = dHeight - rcPrintableArea.Height - dHardMarginYTop
			End If
			nResolutionX = pageSettings.PrinterResolution.X
			nResolutionY = pageSettings.PrinterResolution.Y
		End If
	End Sub

End Class
