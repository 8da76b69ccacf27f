/*
 * Declares the integer-valued enumerations and one dual interface through which this program
 * exchanges chart settings with a COM component. Each type carries a fixed Guid so that its
 * identity in the type library does not change. Each enum member has an explicit value, because
 * values cross the COM boundary as plain integers and the other side reads them by number, not by
 * name. The only interface, IADXFunction, is imported rather than implemented here and exposes two
 * read-only properties. No type holds state or needs calls in a set order, so the main risk in
 * changing this code is renumbering or reordering.
 */
namespace TeeChart {
	using System.Runtime.InteropServices;

	// Enums
	[Guid("7B847F6B-A0CA-435E-A159-A872E0E34D15")]
	public enum EToolClass
	{	// from enum EToolClass
		/// <summary>
		/// Values run without gaps from 0 to 18, so an incoming integer can be range-checked with 0
		/// &lt;= v &lt;= 18 before casting. A new member should take the next number at the end,
		/// because inserting one would shift the meaning of every later value.
		/// </summary>
		tcCursor = 0,
		tcDragMarks = 1,
		tcAxisArrow = 2,
		tcDrawLine = 3,
		tcNearest = 4,
		tcColorband = 5,
		tcColorLine = 6,
		tcRotate = 7,
		tcMarksTip = 8,
		tcChartImage = 9,
		tcAnnotate = 10,
		tcPageNumber = 11,
		tcGridTranspose = 12,
		tcExtraLegend = 13,
		tcSeriesAnimation = 14,
		tcGantt = 15,
		tcGridBand = 16,
		tcPie = 17,
		tcDragPoint = 18,
	}

	/// <summary>
	/// The six periods are numbered 0 to 5, so default(ECompressionPeriod) is ocDay and an unset
	/// field of this type reads as ocDay rather than as no value.
	/// </summary>
	[Guid("958F1FA8-F0E7-4AC2-AF54-88BB5B7F143E")]
	public enum ECompressionPeriod
	{	// from enum ECompressionPeriod
		ocDay = 0,
		ocWeek = 1,
		ocMonth = 2,
		ocBiMonth = 3,
		ocQuarter = 4,
		ocYear = 5,
	}

	/// <summary>
	/// These members are not small ordinals but large hexadecimal constants. clNone is exactly one
	/// below clTeeColor (0x20000000 - 1 = 0x1fffffff), and no member equals 0, so
	/// default(EConstants) matches no name here.
	/// </summary>
	[Guid("D7C33941-9574-427F-B4CE-72E31F511A89")]
	public enum EConstants
	{	// from enum EConstants
		/// <summary>
		/// TypeLibVar(1) sets the TypeLibVarFlags.FReadOnly flag in the type library metadata for
		/// the member below. It does not change the integer that C# code sees, and the same holds
		/// wherever this attribute appears in the file.
		/// </summary>
		[TypeLibVar(1)]
		clTeeColor = 0x20000000,
		clNone = 0x1fffffff,
	}

	[Guid("91DEAFC4-8631-47C9-BBD6-4519A2F18628")]
	public enum ECursorToolStyle
	{	// from enum ECursorToolStyle
		cssHorizontal = 0,
		cssVertical = 1,
		cssBoth = 2,
	}

	[Guid("0340252D-74D8-44F0-842D-F9CCDC572BC7")]
	public enum EDragMode
	{	// from enum EDragMode
		dmManual = 0,
		dmAutomatic = 1,
	}

	[Guid("58AD1EFF-47B6-4B4E-BB9F-9829C1E159D7")]
	public enum EDragPointStyle
	{	// from enum EDragPointStyle
		dsX = 0,
		dsY = 1,
		dsBoth = 2,
	}

	/// <summary>
	/// dsDragEnter and EDragPointStyle.dsX both hold 0 and share a prefix, but they belong to
	/// different enums. C# code must qualify them by type, and equal numbers do not make them
	/// interchangeable.
	/// </summary>
	[Guid("32EF0807-5EBE-47EA-B17B-D852C8324EB4")]
	public enum EDragState
	{	// from enum EDragState
		dsDragEnter = 0,
		dsDragLeave = 1,
		dsDragMove = 2,
	}

	[Guid("E3F89375-655A-47B0-8EFE-F733560F393F")]
	public enum EGIFCompression
	{	// from enum EGIFCompression
		gcLZW = 0,
		gcRLE = 1,
	}

	[Guid("211B6A87-3874-429F-955C-37C080069CCC")]
	public enum EGIFDitherMode
	{	// from enum EGIFDitherMode
		dmNearest = 0,
		dmFloydSteinberg = 1,
		dmStucki = 2,
		dmSierra = 3,
		dmJaJuNI = 4,
		dmSteveArche = 5,
		dmBurkes = 6,
	}

	/// <summary>
	/// The nine reduction modes run from 0 to 8, with rmNone at 0, so an unset value of this type
	/// means rmNone.
	/// </summary>
	[Guid("3956303C-C1BD-44CD-8D43-477F7495855C")]
	public enum EGIFColorReduction
	{	// from enum EGIFColorReduction
		rmNone = 0,
		rmWindows20 = 1,
		rmWindows256 = 2,
		rmWindowsGray = 3,
		rmMonochrome = 4,
		rmGrayScale = 5,
		rmNetscape = 6,
		rmQuantize = 7,
		rmQuantize256 = 8,
	}

	[Guid("0A736C7E-1141-4D78-BFDA-CF2D4B8FD29D")]
	public enum EGroupFormula
	{	// from enum EGroupFormula
		gfCount = 0,
		gfSum = 1,
	}

	[Guid("773A7335-30D4-4691-B8FD-569DFB8B396E")]
	public enum EHandStyle
	{	// from enum EHandStyle
		hsLine = 0,
		hsTriangle = 1,
	}

	[Guid("5E263382-B779-4118-B597-7AFC90B320D6")]
	public enum EHorizontalAxis
	{	// from enum EHorizontalAxis
		/// <summary>
		/// Only the first two members are flagged read-only in the type library. The values still
		/// run without gaps from 0 to 3, so callers see no difference in the numbers.
		/// </summary>
		[TypeLibVar(1)]
		aTopAxis = 0,
		[TypeLibVar(1)]
		aBottomAxis = 1,
		aBothHorizAxis = 2,
		aCustomHorizAxis = 3,
	}

	[Guid("B33CF8B0-61B6-4973-9239-BFF70B283A6A")]
	public enum EJPEGPerformance
	{	// from enum EJPEGPerformance
		jpegBestQuality = 0,
		jpegBestSpeed = 1,
	}

	[Guid("2F605418-74C1-44FA-8B3B-060ADDB8A475")]
	public enum ELegendAlignment
	{	// from enum ELegendAlignment
		laLeft = 0,
		laRight = 1,
		laTop = 2,
		laBottom = 3,
	}

	[Guid("AF1C0618-D537-4999-B45A-4400AB785F0B")]
	public enum ELegendStyle
	{	// from enum ELegendStyle
		lsAuto = 0,
		lsSeries = 1,
		lsValues = 2,
		lsLastValues = 3,
	}

	[Guid("4787E484-6B75-46E0-AD41-D7F8D1B7E32D")]
	public enum ELegendSymbolPosition
	{	// from enum ELegendSymbolPosition
		spLeft = 0,
		spRight = 1,
	}

	[Guid("CA604977-C998-4B06-9DB2-764989E1B054")]
	public enum ELegendSymbolSize
	{	// from enum ELegendSymbolSize
		lcsPercent = 0,
		lcsPixels = 1,
	}

	/// <summary>
	/// Members 0 to 5 carry the read-only flag and members 6 to 9 do not. The numbering stays
	/// continuous across that split, so appending should continue from 10.
	/// </summary>
	[Guid("55ECBFCF-72D8-4AAE-A469-9177913B523E")]
	public enum ELegendTextStyle
	{	// from enum ELegendTextStyle
		[TypeLibVar(1)]
		ltsPlain = 0,
		[TypeLibVar(1)]
		ltsLeftValue = 1,
		[TypeLibVar(1)]
		ltsRightValue = 2,
		[TypeLibVar(1)]
		ltsLeftPercent = 3,
		[TypeLibVar(1)]
		ltsRightPercent = 4,
		[TypeLibVar(1)]
		ltsXValue = 5,
		ltsValue = 6,
		ltsPercent = 7,
		ltsXAndValue = 8,
		ltsXAndPercent = 9,
	}

	[Guid("F86D15B7-60DC-4FFA-9889-1F0BF5540CA1")]
	public enum EMarginUnits
	{	// from enum EMarginUnits
		muPercent = 0,
		muPixels = 1,
	}

	/// <summary>
	/// smsXY = 9 is the only member without the read-only flag. Every value from 0 to 9 is used, so
	/// 10 is the next free number.
	/// </summary>
	[Guid("BB90D5B7-88D2-41DD-8238-3D6053558532")]
	public enum EMarkStyle
	{	// from enum EMarkStyle
		[TypeLibVar(1)]
		smsValue = 0,
		[TypeLibVar(1)]
		smsPercent = 1,
		[TypeLibVar(1)]
		smsLabel = 2,
		[TypeLibVar(1)]
		smsLabelPercent = 3,
		[TypeLibVar(1)]
		smsLabelValue = 4,
		[TypeLibVar(1)]
		smsLegend = 5,
		[TypeLibVar(1)]
		smsPercentTotal = 6,
		[TypeLibVar(1)]
		smsLabelPercentTotal = 7,
		[TypeLibVar(1)]
		smsXValue = 8,
		smsXY = 9,
	}

	[Guid("DB3B534C-9BEC-4ED2-A726-CA27B4391738")]
	public enum EMarkToolMouseAction
	{	// from enum EMarkToolMouseAction
		mtmMove = 0,
		mtmClick = 1,
	}

	/// <summary>
	/// This enum has no side-by-side member, so its numbers do not line up with EMultiBar. For
	/// example, casting EMultiBar.mbStacked (2) to EMultiArea gives maStacked100, not maStacked.
	/// </summary>
	[Guid("3ED9A665-B0DF-4AA7-A04B-04B2DEACF011")]
	public enum EMultiArea
	{	// from enum EMultiArea
		[TypeLibVar(1)]
		maNone = 0,
		[TypeLibVar(1)]
		maStacked = 1,
		[TypeLibVar(1)]
		maStacked100 = 2,
	}

	/// <summary>
	/// mbSide occupies 1, which pushes each stacked option one place above its EMultiArea
	/// counterpart. Conversions between the two enums must therefore map by name, not by integer.
	/// </summary>
	[Guid("D844DACD-D98E-4E54-89CB-E44BF533ADCF")]
	public enum EMultiBar
	{	// from enum EMultiBar
		mbNone = 0,
		mbSide = 1,
		mbStacked = 2,
		mbStacked100 = 3,
		mbSideAll = 4,
		mbSelfStack = 5,
	}

	[Guid("3C835574-2A14-4B0E-8958-DCC8D634D626")]
	public enum ENearestToolStyle
	{	// from enum ENearestToolStyle
		hsNone = 0,
		hsCircle = 1,
		hsRectangle = 2,
		hsDiamond = 3,
	}

	[Guid("282BDAA6-7EC6-414B-960C-FB518A293B5C")]
	public enum EPaletteStyle
	{	// from enum EPaletteStyle
		psPale = 0,
		psStrong = 1,
	}

	[Guid("F6A0888B-BF76-49AA-BF2D-10633B332F49")]
	public enum EPanelBevel
	{	// from enum EPanelBevel
		bvNone = 0,
		bvLowered = 1,
		bvRaised = 2,
	}

	[Guid("C5740040-BD58-414E-9EF2-0DC586DBC842")]
	public enum EGanttToolPartBar
	{	// from enum EGanttToolPartBar
		pbStart = 0,
		pbAll = 1,
		pbEnd = 2,
	}

	[Guid("BBFD0373-4DCF-4A44-8A9C-FC09A1D2D195")]
	public enum EPenEndStyle
	{	// from enum EPenEndStyle
		esRound = 0,
		esSquare = 1,
		esFlat = 2,
	}

	[Guid("A78A537A-407D-4F50-8D33-3DF2D78A1566")]
	public enum EPieOtherStyle
	{	// from enum EPieOtherStyle
		poNone = 0,
		poBelowPercent = 1,
		poBelowValue = 2,
	}

	[Guid("E4D180D3-3FA6-40E9-860D-BBCEDD373DEA")]
	public enum EPieToolStyle
	{	// from enum EPieToolStyle
		ptFocus = 0,
		ptExplode = 1,
	}

	[Guid("65237782-D8D3-4669-9F16-1F3BBA59253D")]
	public enum EGradientDirection
	{	// from enum EGradientDirection
		[TypeLibVar(1)]
		gdTopBottom = 0,
		[TypeLibVar(1)]
		gdBottomTop = 1,
		[TypeLibVar(1)]
		gdLeftRight = 2,
		[TypeLibVar(1)]
		gdRightLeft = 3,
		gdFromCenter = 4,
		gdFromTopLeft = 5,
		gdFromBottomLeft = 6,
		gdRadial = 7,
	}

	/// <summary>
	/// The ordinal is not the bit depth: pf8bit is 3 and pf24bit is 6. Code that needs the depth
	/// must map each member explicitly instead of using the value.
	/// </summary>
	[Guid("6DFF08A2-CA14-4653-B719-EE95CE8BCBF9")]
	public enum EPixelFormat
	{	// from enum EPixelFormat
		pfDevice = 0,
		pf1bit = 1,
		pf4bit = 2,
		pf8bit = 3,
		pf15bit = 4,
		pf16bit = 5,
		pf24bit = 6,
		pf32bit = 7,
	}

	[Guid("8B64B10D-A882-4155-86EF-029036B75220")]
	public enum EPositionUnits
	{	// from enum EPositionUnits
		puPercent = 0,
		puPixels = 1,
	}

	[Guid("137F30CD-FE81-4FDC-9FBF-F99627B62613")]
	public enum EPointerStyle
	{	// from enum EPointerStyle
		psRectangle = 0,
		psCircle = 1,
		psTriangle = 2,
		psDownTriangle = 3,
		psCross = 4,
		psDiagCross = 5,
		psStar = 6,
		psDiamond = 7,
		psSmallDot = 8,
		psNothing = 9,
		psLeftTriangle = 10,
		psRightTriangle = 11,
	}

	[Guid("B8476424-C0FC-4031-A5DE-F80FDFA818F6")]
	public enum EPrinterOrientation
	{	// from enum EPrinterOrientation
		[TypeLibVar(1)]
		poPortrait = 0,
		[TypeLibVar(1)]
		poLandscape = 1,
	}

	[Guid("83A7601E-9901-4A28-800F-268EA33E3E75")]
	public enum ERSIStyle
	{	// from enum ERSIStyle
		rsiOpenClose = 0,
		rsiClose = 1,
	}

	/// <summary>
	/// There are 45 series classes numbered 0 to 44 with no gaps. An integer outside that range has
	/// no named member after casting.
	/// </summary>
	[Guid("B1B5AC19-948B-4E57-9A66-368551AE8F16")]
	public enum ESeriesClass
	{	// from enum ESeriesClass
		scLine = 0,
		scBar = 1,
		scHorizBar = 2,
		scArea = 3,
		scPoint = 4,
		scPie = 5,
		scFastLine = 6,
		scShape = 7,
		scGantt = 8,
		scBubble = 9,
		scArrow = 10,
		scCandle = 11,
		scPolar = 12,
		scSurface = 13,
		scVolume = 14,
		scErrorBar = 15,
		scBezier = 16,
		scContour = 17,
		scError = 18,
		scPoint3D = 19,
		scRadar = 20,
		scClock = 21,
		scWindRose = 22,
		scBar3D = 23,
		scImageBar = 24,
		scDonut = 25,
		scTriSurface = 26,
		scBox = 27,
		scHorizBox = 28,
		scHistogram = 29,
		scColorGrid = 30,
		scBarJoin = 31,
		scHighLow = 32,
		scWaterfall = 33,
		scSmith = 34,
		scPyramid = 35,
		scMap = 36,
		scHorizLine = 37,
		scFunnel = 38,
		scCalendar = 39,
		scHorizArea = 40,
		scPointFigure = 41,
		scGauge = 42,
		scVector3D = 43,
		scTower = 44,
	}

	/// <summary>
	/// cssNone (0) shares its prefix with ECursorToolStyle.cssHorizontal (also 0), but the two
	/// enums are separate types with unrelated meanings.
	/// </summary>
	[Guid("7364198A-2B1C-4CC4-B79F-5A115B720CEF")]
	public enum ECustomSeriesStack
	{	// from enum ECustomSeriesStack
		cssNone = 0,
		cssOverlap = 1,
		cssStack = 2,
		cssStack100 = 3,
	}

	[Guid("4C85DADD-C7EA-4C2C-92AF-D852B18BD7DB")]
	public enum EShapeStyle
	{	// from enum EShapeStyle
		[TypeLibVar(1)]
		chasRectangle = 0,
		[TypeLibVar(1)]
		chasCircle = 1,
		[TypeLibVar(1)]
		chasVertLine = 2,
		[TypeLibVar(1)]
		chasHorizLine = 3,
		[TypeLibVar(1)]
		chasTriangle = 4,
		[TypeLibVar(1)]
		chasInvertTriangle = 5,
		[TypeLibVar(1)]
		chasLine = 6,
		[TypeLibVar(1)]
		chasDiamond = 7,
		chasCube = 8,
		chasCross = 9,
		chasDiagCross = 10,
		chasStar = 11,
		chasPyramid = 12,
		chasInvertPyramid = 13,
	}

	[Guid("AF28482A-4657-42A3-B030-005CD95B1681")]
	public enum EShapeXYStyle
	{	// from enum EShapeXYStyle
		[TypeLibVar(1)]
		xysPixels = 0,
		[TypeLibVar(1)]
		xysAxis = 1,
		xysAxisOrigin = 2,
	}

	/// <summary>
	/// The 34 function types run from 0 to 33. tfCustom = 26 is not the last member, so it must not
	/// be used as an upper bound; tfCompress through tfPerformance follow it.
	/// </summary>
	[Guid("0FA98769-68B9-4844-B5D9-26D1BE9A80BB")]
	public enum EFunctionType
	{	// from enum EFunctionType
		tfCopy = 0,
		tfAdd = 1,
		tfSubtract = 2,
		tfMultiply = 3,
		tfDivide = 4,
		tfAverage = 5,
		tfHigh = 6,
		tfLow = 7,
		tfMovavg = 8,
		tfExpavg = 9,
		tfMomentum = 10,
		tfCurveFit = 11,
		tfRSI = 12,
		tfTrend = 13,
		tfStdDeviation = 14,
		tfCumulative = 15,
		tfCount = 16,
		tfExpTrend = 17,
		tfExpMovAvg = 18,
		tfMomentumDiv = 19,
		tfRMS = 20,
		tfMACD = 21,
		tfStochastic = 22,
		tfBollinger = 23,
		tfADX = 24,
		tfSmoothing = 25,
		tfCustom = 26,
		tfCompress = 27,
		tfCrossPoints = 28,
		tfCLV = 29,
		tfOBV = 30,
		tfCCI = 31,
		tfPVO = 32,
		tfPerformance = 33,
	}

	/// <summary>
	/// ComImport means the implementation comes from a COM object rather than from this code. The
	/// two TypeLibType flags make the interface callable both through its vtable and through
	/// IDispatch. For an imported interface, declaration order sets the vtable slots, so swapping
	/// DMDown and DMUp would send early-bound calls to the wrong slot even though their DispIds
	/// would still match.
	/// </summary>
	[ComImport]
	[Guid("7FAE3B89-6418-4D50-A8A0-73657E466B0E")]
	[TypeLibType(TypeLibTypeFlags.FDual | TypeLibTypeFlags.FDispatchable)]
	public interface IADXFunction
	{
		/// <summary>
		/// Late-bound callers locate this property by DispId 1, so that number must stay distinct
		/// from DMUp's 2.
		/// </summary>
		[DispId(1)]
		ISeries DMDown
		{
			// The return value is marshaled as a COM interface pointer. With only a getter, this
			// series can be read but not replaced through this interface.
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}

		[DispId(2)]
		ISeries DMUp
		{
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}
	}

	[Guid("6E42A77A-839E-4072-B5A3-12551DA47E73")]
	public enum EFunctionPeriodAlign
	{	// from enum EFunctionPeriodAlign
		paFirst = 0,
		paCenter = 1,
		paLast = 2,
	}

	[Guid("038AAA01-8AE4-4006-B810-8B6FAB82B607")]
	public enum EFunctionPeriodStyle
	{	// from enum EFunctionPeriodStyle
		psNumPoints = 0,
		psRange = 1,
	}

	[Guid("9374C9AF-BB14-41A1-BE9E-7D6935F5B23C")]
	public enum ETypeFitting
	{	// from enum ETypeFitting
		[TypeLibVar(1)]
		cfPolynomial = 0,
		cfLogarithmic = 1,
		cfExponential = 2,
	}

	/// <summary>
	/// loNone holds 0, so a field of this type that was never set means no ordering.
	/// </summary>
	[Guid("E6A16A85-618F-4B8C-A206-A1BF6428ADDA")]
	public enum EValueListOrder
	{	// from enum EValueListOrder
		loNone = 0,
		loAscending = 1,
		loDescending = 2,
	}

	[Guid("802A61CB-1C62-4068-B7BE-930FD273E57F")]
	public enum EVerticalAxis
	{	// from enum EVerticalAxis
		aLeftAxis = 0,
		aRightAxis = 1,
		aBothVertAxis = 2,
		aCustomVertAxis = 3,
	}

	[Guid("90ABCA28-527E-4BE0-BC55-17690F7311CC")]
	public enum ETeeVertAlign
	{	// from enum ETeeVertAlign
		vaTop = 0,
		vaCenter = 1,
		vaBottom = 2,
	}

	[Guid("33A4F34C-063E-47CE-9181-D53F76393597")]
	public enum ETextAlignment
	{	// from enum ETextAlignment
		[TypeLibVar(1)]
		aLeft = 0,
		[TypeLibVar(1)]
		aRight = 1,
		[TypeLibVar(1)]
		aCenter = 2,
	}

	[Guid("F91FAF8B-1873-41EA-B754-98290E15EF1E")]
	public enum ETitleAlignment
	{	// from enum ETitleAlignment
		taLeftJustify = 0,
		taRightJustify = 1,
		taCenter = 2,
	}

	[Guid("34656EEA-B992-45EE-8A67-E93CEC13AAF1")]
	public enum ETeeZoomDirection
	{	// from enum ETeeZoomDirection
		tzdHorizontal = 0,
		tzdVertical = 1,
		tzdBoth = 2,
	}

	/// <summary>
	/// Apart from ssNone, each value is a separate power of two, so states combine with bitwise OR.
	/// For example, Shift plus Ctrl is 1 | 4 = 5, which has no named member. Test a state with
	/// bitwise AND rather than equality. Without a Flags attribute, ToString on 5 prints "5".
	/// </summary>
	[Guid("14CFF1DB-73A1-42B3-B1D4-428F347E50FD")]
	public enum EShiftState
	{	// from enum EShiftState
		ssNone = 0,
		[TypeLibVar(1)]
		ssShift = 1,
		[TypeLibVar(1)]
		ssAlt = 2,
		[TypeLibVar(1)]
		ssCtrl = 4,
	}

	/// <summary>
	/// The 17 editor pages run from 0 to 16 without gaps.
	/// </summary>
	[Guid("D2AB3DE2-4069-441D-BF89-C778CDAC079C")]
	public enum ETeeEditorPage
	{	// from enum ETeeEditorPage
		epMain = 0,
		epGeneral = 1,
		epAxis = 2,
		epTitles = 3,
		epLegend = 4,
		epPanel = 5,
		epPaging = 6,
		epWalls = 7,
		epAspect = 8,
		epSeriesGeneral = 9,
		epSeriesMarks = 10,
		epAllSeries = 11,
		epSeriesData = 12,
		epExport = 13,
		epTools = 14,
		epPrintPreview = 15,
		epOpenGL = 16,
	}

	[Guid("DAFC4C84-65A0-4FB1-BCC8-BA9C2A764ED0")]
	public enum ETeePreviewPanelOrientation
	{	// from enum ETeePreviewPanelOrientation
		ppoDefault = 0,
		ppoPortrait = 1,
		ppoLandscape = 2,
	}

	[Guid("48D13849-89F7-418E-9C06-9EBD7D9A4F81")]
	public enum ETowerStyle
	{	// from enum ETowerStyle
		tsCube = 0,
		tsRectangle = 1,
		tsCover = 2,
		tsCylinder = 3,
		tsArrow = 4,
		tsCone = 5,
		tsPyramid = 6,
	}

	[Guid("92DBD0E0-3645-4D12-988E-832A9A5BA16B")]
	public enum EStreamType
	{	// from enum EStreamType
		stJpeg = 0,
		stTeeTemplate = 1,
	}

	[Guid("BADF6B38-F2CE-4A6B-AD94-AFCB5AF7C187")]
	public enum ETeeCommanderControls
	{	// from enum ETeeCommanderControls
		tcbNormal = 0,
		tcbSeparator = 1,
		tcbRotate = 2,
		tcbMove = 3,
		tcbZoom = 4,
		tcbDepth = 5,
		tcbEdit = 6,
		tcbPrintPreview = 7,
		tcbCopy = 8,
		tcbSave = 9,
		tcbLabel = 10,
		tcb3D = 11,
	}

	/// <summary>
	/// The values are powers of two starting at 1, and there is no member for 0. An uninitialized
	/// EMouseButton therefore holds 0, which equals none of the named buttons.
	/// </summary>
	[Guid("EA31C630-6D5C-4D6E-8F09-9C6F2C694E92")]
	public enum EMouseButton
	{	// from enum EMouseButton
		[TypeLibVar(1)]
		mbLeft = 1,
		[TypeLibVar(1)]
		mbRight = 2,
		[TypeLibVar(1)]
		mbMiddle = 4,
	}

	[Guid("C68DBB19-C311-4121-8A15-8DB522A9FE2E")]
	public enum EErrorSeriesStyle
	{	// from enum EErrorSeriesStyle
		essLeft = 0,
		essRight = 1,
		essLeftRight = 2,
		essTop = 3,
		essBottom = 4,
		essTopBottom = 5,
	}

	[Guid("E050A4AC-DFD9-4D1D-9FE9-1D554A0DCFAE")]
	public enum EErrorWidthUnits
	{	// from enum EErrorWidthUnits
		[TypeLibVar(1)]
		ewuPercent = 0,
		[TypeLibVar(1)]
		ewuPixels = 1,
	}

	/// <summary>
	/// dstAllRecords holds 0, so it is the value of an unset field.
	/// </summary>
	[Guid("17061C41-0FC8-4D2F-9D94-BD78BD7B78FD")]
	public enum EDatasourceType
	{	// from enum EDatasourceType
		dstAllRecords = 0,
		dstSingleRecord = 1,
	}

	/// <summary>
	/// dtNone is placed last at 27 rather than at 0, so default(EDateTimeStep) is dtOneMicrosecond.
	/// Because dtNone is numerically greater than every step, ordering by value matches the step
	/// names only for 0 to 26.
	/// </summary>
	[Guid("85ACBBA7-3483-4F13-BC92-540181AC1AC0")]
	public enum EDateTimeStep
	{	// from enum EDateTimeStep
		[TypeLibVar(1)]
		dtOneMicrosecond = 0,
		[TypeLibVar(1)]
		dtOneMillisecond = 1,
		[TypeLibVar(1)]
		dtOneSecond = 2,
		[TypeLibVar(1)]
		dtFiveSeconds = 3,
		[TypeLibVar(1)]
		dtTenSeconds = 4,
		[TypeLibVar(1)]
		dtFifteenSeconds = 5,
		[TypeLibVar(1)]
		dtThirtySeconds = 6,
		[TypeLibVar(1)]
		dtOneMinute = 7,
		[TypeLibVar(1)]
		dtFiveMinutes = 8,
		[TypeLibVar(1)]
		dtTenMinutes = 9,
		[TypeLibVar(1)]
		dtFifteenMinutes = 10,
		[TypeLibVar(1)]
		dtThirtyMinutes = 11,
		[TypeLibVar(1)]
		dtOneHour = 12,
		[TypeLibVar(1)]
		dtTwoHours = 13,
		[TypeLibVar(1)]
		dtSixHours = 14,
		[TypeLibVar(1)]
		dtTwelveHours = 15,
		[TypeLibVar(1)]
		dtOneDay = 16,
		[TypeLibVar(1)]
		dtTwoDays = 17,
		[TypeLibVar(1)]
		dtThreeDays = 18,
		[TypeLibVar(1)]
		dtOneWeek = 19,
		[TypeLibVar(1)]
		dtHalfMonth = 20,
		[TypeLibVar(1)]
		dtOneMonth = 21,
		[TypeLibVar(1)]
		dtTwoMonths = 22,
		/// <summary>
		/// The read-only flag stops after dtTwoMonths. Members 23 to 27 carry no TypeLibVar
		/// attribute.
		/// </summary>
		dtThreeMonths = 23,
		dtFourMonths = 24,
		dtSixMonths = 25,
		dtOneYear = 26,
		dtNone = 27,
	}

	/// <summary>
	/// clCustom (0) shares the cl prefix with the EConstants members, but it is a separate type.
	/// Its small ordinals are unrelated to those large constants.
	/// </summary>
	[Guid("A7EF33CF-D3FF-4DCD-9E3F-1D0880A0C430")]
	public enum EColorLineStyle
	{	// from enum EColorLineStyle
		clCustom = 0,
		clMaximum = 1,
		clCenter = 2,
		clMinimum = 3,
	}
}
