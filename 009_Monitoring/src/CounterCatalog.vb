''' <summary>
''' Declares codes in blocks of sixteen per group, so printMono is 17, copyColor 34 and
''' modularPageCount 81.
''' </summary>
Friend Class CounterCatalog
	
	Friend Enum [Enum]
		totalPicked = 1
		totalSafe
		totalMonoSafe
		totalColorSafe
		printNHold
		usbDirect
		printTotal = 16
		printMono
		printColor
		copyTotal = 32
		copyMono
		copyColor
		faxTotal = 48
		faxMono
		faxColor
		blankTotal = 64
		blankPrint
		blankCopy
		blankFax
		printerPageCount = 80
		modularPageCount
	End Enum
	
End Class
