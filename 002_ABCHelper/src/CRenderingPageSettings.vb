Imports System
Imports System.Drawing.Printing

''' <summary>
''' Printer page geometry in PageSettings units. All values stay 0 when pageSettings is Nothing.
''' </summary>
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
			' Landscape swaps the paper and printable-area dimensions. The right and bottom
			' margins are what remains after the printable area and the hard margin. For example,
			' width 850, printable 800 and left 25 give right 25.
			If pageSettings.Landscape = True Then
				dWidth = pageSettings.PaperSize.Height
				dHeight = pageSettings.PaperSize.Width
				dHardMarginXLeft = pageSettings.HardMarginX
				dHardMarginXRight = dWidth - pageSettings.PrintableArea.Height - dHardMarginXLeft
				dHardMarginYTop = pageSettings.HardMarginY
				dHardMarginYBottom = dHeight - pageSettings.PrintableArea.Width - dHardMarginYTop
			Else
				dWidth = pageSettings.PaperSize.Width
				dHeight = pageSettings.PaperSize.Height
				dHardMarginXLeft = pageSettings.HardMarginX
				dHardMarginXRight = dWidth - pageSettings.PrintableArea.Width - dHardMarginXLeft
				dHardMarginYTop = pageSettings.HardMarginY
				dHardMarginYBottom = dHeight - pageSettings.PrintableArea.Height - dHardMarginYTop
			End If
			nResolutionX = pageSettings.PrinterResolution.X
			nResolutionY = pageSettings.PrinterResolution.Y
		End If
	End Sub

End Class
