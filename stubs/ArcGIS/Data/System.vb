' Stand-in for ArcObjects (ESRI.ArcGIS, ESRI.ArcGIS.esriSystem): the members TelnoVik calls.
' Plain .NET objects: UID, property sets, arrays, sets, number formats, progressors and cancel trackers.
Imports System.Globalization

Namespace ESRI.ArcGIS

    Public Enum ProductCode
        Engine = 1
        Desktop = 2
        Server = 3
    End Enum

    Public NotInheritable Class RuntimeManager
        Public Shared Function Bind(ByVal product As ProductCode) As Boolean
            Return True
        End Function
    End Class

End Namespace

Namespace ESRI.ArcGIS.esriSystem

    Public Enum esriLicenseProductCode
        esriLicenseProductCodeEngine = 10
        esriLicenseProductCodeBasic = 40
        esriLicenseProductCodeStandard = 50
        esriLicenseProductCodeAdvanced = 60
    End Enum

    Public Enum esriLicenseExtensionCode
        esriLicenseExtensionCode3DAnalyst = 9
        esriLicenseExtensionCodeSpatialAnalyst = 10
    End Enum

    Public Enum esriLicenseStatus
        esriLicenseAvailable = 10
        esriLicenseNotLicensed = 20
        esriLicenseUnavailable = 30
        esriLicenseFailure = 40
        esriLicenseAlreadyInitialized = 50
        esriLicenseNotInitialized = 60
        esriLicenseCheckedOut = 70
        esriLicenseCheckedIn = 80
    End Enum

    Public Enum esriExtensionState
        esriESEnabled = 1
        esriESDisabled = 2
        esriESUnavailable = 4
    End Enum

    Public Enum esriNumericAlignmentEnum
        esriAlignRight = 0
        esriAlignLeft = 1
    End Enum

    Public Enum esriRoundingOptionEnum
        esriRoundNumberOfDecimals = 0
        esriRoundNumberOfSignificantDigits = 1
    End Enum

    Public Structure tagRECT
        Public left As Integer
        Public top As Integer
        Public right As Integer
        Public bottom As Integer
    End Structure

    '---------------- licensing (reports the product as initialized)

    Public Interface IAoInitialize
        Function Initialize(ByVal ProductCode As esriLicenseProductCode) As esriLicenseStatus
        Function CheckOutExtension(ByVal extensionCode As esriLicenseExtensionCode) As esriLicenseStatus
        Function CheckInExtension(ByVal extensionCode As esriLicenseExtensionCode) As esriLicenseStatus
        Sub Shutdown()
    End Interface

    Public Class AoInitialize
        Implements IAoInitialize
        Public Function Initialize(ByVal ProductCode As esriLicenseProductCode) As esriLicenseStatus Implements IAoInitialize.Initialize
            Return esriLicenseStatus.esriLicenseCheckedOut
        End Function
        Public Function CheckOutExtension(ByVal extensionCode As esriLicenseExtensionCode) As esriLicenseStatus Implements IAoInitialize.CheckOutExtension
            Return esriLicenseStatus.esriLicenseCheckedOut
        End Function
        Public Function CheckInExtension(ByVal extensionCode As esriLicenseExtensionCode) As esriLicenseStatus Implements IAoInitialize.CheckInExtension
            Return esriLicenseStatus.esriLicenseCheckedIn
        End Function
        Public Sub Shutdown() Implements IAoInitialize.Shutdown
        End Sub
    End Class

    Public Class AoInitializeClass
        Inherits AoInitialize
    End Class

    '---------------- UID

    Public Interface IUID
        Property Value As Object
    End Interface

    Public Class UID
        Implements IUID
        Private m_value As Object
        Public Property Value As Object Implements IUID.Value
            Get
                Return m_value
            End Get
            Set(ByVal v As Object)
                m_value = v
            End Set
        End Property
        Public Overrides Function ToString() As String
            Return CStr(m_value)
        End Function
        ''' <summary>A UID handed where a ProgID is asked for (IObjectFactory.Create) gives its value.</summary>
        Public Shared Widening Operator CType(ByVal u As UID) As String
            Return If(u Is Nothing, Nothing, CStr(u.m_value))
        End Operator
    End Class

    Public Class UIDClass
        Inherits UID
    End Class

    Public Interface IEnumUID
        Function [Next]() As UID
        Sub Reset()
    End Interface

    '---------------- property set

    Public Interface IPropertySet
        Sub SetProperty(ByVal Name As String, ByVal Value As Object)
        Function GetProperty(ByVal Name As String) As Object
        ReadOnly Property Count As Integer
    End Interface

    Public Class PropertySet
        Implements IPropertySet
        Private ReadOnly m_props As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Public Sub SetProperty(ByVal Name As String, ByVal Value As Object) Implements IPropertySet.SetProperty
            m_props(Name) = Value
        End Sub
        Public Function GetProperty(ByVal Name As String) As Object Implements IPropertySet.GetProperty
            Dim v As Object = Nothing
            m_props.TryGetValue(Name, v)
            Return v
        End Function
        Public ReadOnly Property Count As Integer Implements IPropertySet.Count
            Get
                Return m_props.Count
            End Get
        End Property
    End Class


    '---------------- arrays and sets

    Public Interface IArray
        ReadOnly Property Count As Integer
        ReadOnly Property Element(ByVal index As Integer) As Object
        Sub Add(ByVal unk As Object)
        Sub Insert(ByVal index As Integer, ByVal unk As Object)
        Sub Remove(ByVal index As Integer)
    End Interface

    Public Class Array
        Implements IArray
        Private ReadOnly m_items As New List(Of Object)
        Public ReadOnly Property Count As Integer Implements IArray.Count
            Get
                Return m_items.Count
            End Get
        End Property
        Public ReadOnly Property Element(ByVal index As Integer) As Object Implements IArray.Element
            Get
                Return m_items(index)
            End Get
        End Property
        Public Sub Add(ByVal unk As Object) Implements IArray.Add
            m_items.Add(unk)
        End Sub
        Public Sub Insert(ByVal index As Integer, ByVal unk As Object) Implements IArray.Insert
            m_items.Insert(index, unk)
        End Sub
        Public Sub Remove(ByVal index As Integer) Implements IArray.Remove
            m_items.RemoveAt(index)
        End Sub
    End Class


    Public Interface ILongArray
        ReadOnly Property Count As Integer
        ReadOnly Property Element(ByVal index As Integer) As Integer
        Sub Add(ByVal value As Integer)
        Sub Remove(ByVal index As Integer)
    End Interface

    Public Class LongArray
        Implements ILongArray
        Private ReadOnly m_items As New List(Of Integer)
        Public ReadOnly Property Count As Integer Implements ILongArray.Count
            Get
                Return m_items.Count
            End Get
        End Property
        Public ReadOnly Property Element(ByVal index As Integer) As Integer Implements ILongArray.Element
            Get
                Return m_items(index)
            End Get
        End Property
        Public Sub Add(ByVal value As Integer) Implements ILongArray.Add
            m_items.Add(value)
        End Sub
        Public Sub Remove(ByVal index As Integer) Implements ILongArray.Remove
            m_items.RemoveAt(index)
        End Sub
    End Class


    Public Interface ISet
        ReadOnly Property Count As Integer
        Sub Add(ByVal unk As Object)
        Function [Next]() As Object
        Sub Reset()
    End Interface

    Public Class [Set]
        Implements ISet
        Private ReadOnly m_items As New List(Of Object)
        Private m_pos As Integer
        Public ReadOnly Property Count As Integer Implements ISet.Count
            Get
                Return m_items.Count
            End Get
        End Property
        Public Sub Add(ByVal unk As Object) Implements ISet.Add
            If Not m_items.Contains(unk) Then m_items.Add(unk)
        End Sub
        Public Function [Next]() As Object Implements ISet.Next
            If m_pos >= m_items.Count Then Return Nothing
            m_pos += 1
            Return m_items(m_pos - 1)
        End Function
        Public Sub Reset() Implements ISet.Reset
            m_pos = 0
        End Sub
    End Class


    '---------------- misc small interfaces

    Public Interface IClone
        Function Clone() As IClone
    End Interface

    Public Interface IObjectCopy
        Function Copy(ByVal pInObject As Object) As Object
    End Interface

    ''' <summary>
    ''' Copy makes an object of the same class with the same values; the lists it holds are new lists
    ''' of the same items (symbols, colours, rasters and other objects it holds are shared).
    ''' </summary>
    Public Class ObjectCopy
        Implements IObjectCopy
        Public Function Copy(ByVal pInObject As Object) As Object Implements IObjectCopy.Copy
            Const flags As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic
            Dim c As Object = GetType(Object).GetMethod("MemberwiseClone", flags).Invoke(pInObject, Nothing)
            Dim t As Type = c.GetType()
            Do While t IsNot Nothing
                For Each f As Reflection.FieldInfo In t.GetFields(flags Or Reflection.BindingFlags.DeclaredOnly)
                    Dim v As Object = f.GetValue(c)
                    If TypeOf v Is Collections.IList AndAlso Not TypeOf v Is Array Then f.SetValue(c, Activator.CreateInstance(v.GetType(), v))
                Next
                t = t.BaseType
            Loop
            Return c
        End Function
    End Class

    Public Interface IName
        Function Open() As Object
    End Interface

    Public Interface IObjectFactory
        Function Create(ByVal progID As String) As Object
    End Interface

    '---------------- number formats

    Public Interface INumberFormat
        Function ValueToString(ByVal Value As Double) As String
    End Interface

    Public Interface INumericFormat
        Property AlignmentOption As esriNumericAlignmentEnum
        Property AlignmentWidth As Integer
        Property RoundingOption As esriRoundingOptionEnum
        Property RoundingValue As Integer
        Property ShowPlusSign As Boolean
        Property UseSeparator As Boolean
        Property ZeroPad As Boolean
    End Interface

    Public Class NumericFormat
        Implements INumberFormat, INumericFormat
        Public Property AlignmentOption As esriNumericAlignmentEnum = esriNumericAlignmentEnum.esriAlignRight Implements INumericFormat.AlignmentOption
        Public Property AlignmentWidth As Integer = 12 Implements INumericFormat.AlignmentWidth
        Public Property RoundingOption As esriRoundingOptionEnum = esriRoundingOptionEnum.esriRoundNumberOfDecimals Implements INumericFormat.RoundingOption
        Public Property RoundingValue As Integer = 6 Implements INumericFormat.RoundingValue
        Public Property ShowPlusSign As Boolean Implements INumericFormat.ShowPlusSign
        Public Property UseSeparator As Boolean Implements INumericFormat.UseSeparator
        Public Property ZeroPad As Boolean Implements INumericFormat.ZeroPad

        Public Function ValueToString(ByVal Value As Double) As String Implements INumberFormat.ValueToString
            Dim s As String
            If RoundingOption = esriRoundingOptionEnum.esriRoundNumberOfDecimals Then
                Dim fmt As String = If(UseSeparator, "#,##0", "0")
                If RoundingValue > 0 Then fmt &= "." & New String(If(ZeroPad, "0"c, "#"c), RoundingValue)
                s = Value.ToString(fmt, CultureInfo.InvariantCulture)
            Else
                s = Value.ToString("G" & Math.Max(1, RoundingValue).ToString(CultureInfo.InvariantCulture), CultureInfo.InvariantCulture)
            End If
            If ShowPlusSign AndAlso Value > 0 Then s = "+" & s
            If AlignmentOption = esriNumericAlignmentEnum.esriAlignRight Then s = s.PadLeft(AlignmentWidth) Else s = s.PadRight(AlignmentWidth)
            Return s
        End Function

    End Class

    Public Class NumericFormatClass
        Inherits NumericFormat
    End Class

    '---------------- classification

    Public Interface IClassify
        Sub SetHistogramData(ByVal doubleArrayValues As Object, ByVal longArrayFrequencies As Object)
        Sub Classify(ByRef numClasses As Integer)
        ReadOnly Property ClassBreaks As Object
    End Interface

    Public Interface IClassifyGEN
        Sub Classify(ByVal doubleArrayValues As Object, ByVal longArrayFrequencies As Object, ByRef numClasses As Integer)
        ReadOnly Property ClassBreaks As Object
    End Interface

    ''' <summary>Class breaks of equal width between the smallest and largest value.</summary>
    Public Class EqualInterval
        Implements IClassify, IClassifyGEN
        Private m_values As Double()
        Private m_freq As Integer()
        Private m_breaks As Double()

        Public Sub SetHistogramData(ByVal doubleArrayValues As Object, ByVal longArrayFrequencies As Object) Implements IClassify.SetHistogramData
            m_values = ToDoubles(doubleArrayValues)
            m_freq = ToInts(longArrayFrequencies, m_values.Length)
        End Sub

        Public Sub Classify(ByRef numClasses As Integer) Implements IClassify.Classify
            If m_values Is Nothing OrElse m_values.Length = 0 Then Throw New InvalidOperationException("No histogram data")
            Dim lo As Double = m_values.Min(), hi As Double = m_values.Max()
            ReDim m_breaks(numClasses)
            For i As Integer = 0 To numClasses
                m_breaks(i) = lo + (hi - lo) * i / numClasses
            Next
        End Sub

        Public Sub ClassifyGen(ByVal doubleArrayValues As Object, ByVal longArrayFrequencies As Object, ByRef numClasses As Integer) Implements IClassifyGEN.Classify
            SetHistogramData(doubleArrayValues, longArrayFrequencies)
            Classify(numClasses)
        End Sub

        Public ReadOnly Property ClassBreaks As Object Implements IClassify.ClassBreaks, IClassifyGEN.ClassBreaks
            Get
                Return m_breaks
            End Get
        End Property

        Friend Shared Function ToDoubles(ByVal o As Object) As Double()
            Dim l As New List(Of Double)
            For Each v As Object In CType(o, IEnumerable)
                l.Add(Convert.ToDouble(v, CultureInfo.InvariantCulture))
            Next
            Return l.ToArray()
        End Function

        Friend Shared Function ToInts(ByVal o As Object, ByVal n As Integer) As Integer()
            Dim l As New List(Of Integer)
            If o IsNot Nothing Then
                For Each v As Object In CType(o, IEnumerable)
                    l.Add(Convert.ToInt32(v, CultureInfo.InvariantCulture))
                Next
            End If
            While l.Count < n
                l.Add(1)
            End While
            Return l.ToArray()
        End Function
    End Class

    ''' <summary>Class breaks holding about equal counts (weighted by the frequencies).</summary>
    Public Class QuantileClass
        Implements IClassify, IClassifyGEN
        Private m_values As Double()
        Private m_freq As Integer()
        Private m_breaks As Double()

        Public Sub SetHistogramData(ByVal doubleArrayValues As Object, ByVal longArrayFrequencies As Object) Implements IClassify.SetHistogramData
            m_values = EqualInterval.ToDoubles(doubleArrayValues)
            m_freq = EqualInterval.ToInts(longArrayFrequencies, m_values.Length)
        End Sub

        Public Sub Classify(ByRef numClasses As Integer) Implements IClassify.Classify
            If m_values Is Nothing OrElse m_values.Length = 0 Then Throw New InvalidOperationException("No histogram data")
            Dim idx = Enumerable.Range(0, m_values.Length).OrderBy(Function(i) m_values(i)).ToArray()
            Dim total As Long = 0
            For Each i In idx
                total += m_freq(i)
            Next
            Dim breaks As New List(Of Double) From {m_values(idx(0))}
            Dim acc As Long = 0, k As Integer = 1
            For Each i In idx
                acc += m_freq(i)
                While k < numClasses AndAlso acc >= total * k / numClasses
                    If m_values(i) > breaks(breaks.Count - 1) Then breaks.Add(m_values(i))
                    k += 1
                End While
            Next
            Dim last As Double = m_values(idx(idx.Length - 1))
            If last > breaks(breaks.Count - 1) OrElse breaks.Count = 1 Then breaks.Add(last)
            numClasses = breaks.Count - 1
            m_breaks = breaks.ToArray()
        End Sub

        Public Sub ClassifyGen(ByVal doubleArrayValues As Object, ByVal longArrayFrequencies As Object, ByRef numClasses As Integer) Implements IClassifyGEN.Classify
            SetHistogramData(doubleArrayValues, longArrayFrequencies)
            Classify(numClasses)
        End Sub

        Public ReadOnly Property ClassBreaks As Object Implements IClassify.ClassBreaks, IClassifyGEN.ClassBreaks
            Get
                Return m_breaks
            End Get
        End Property
    End Class

    '---------------- progress and cancel

    Public Interface IProgressor
        Property Message As String
        Sub Show()
        Sub Hide()
    End Interface

    Public Interface IStepProgressor
        Inherits IProgressor
        Property MinRange As Integer
        Property MaxRange As Integer
        Property Position As Integer
        Property StepValue As Integer
        Sub [Step]()
    End Interface

    Public Interface IAnimationProgressor
        Inherits IProgressor
        Property Animation As Integer
        Sub [Stop]()
    End Interface

    ''' <summary>A progressor that keeps its state (nothing is shown).</summary>
    Friend Class StepProgressorStandIn
        Implements IStepProgressor, IAnimationProgressor
        Public Property Message As String Implements IProgressor.Message
        Public Property Visible As Boolean
        Public Property MinRange As Integer Implements IStepProgressor.MinRange
        Public Property MaxRange As Integer = 100 Implements IStepProgressor.MaxRange
        Public Property Position As Integer Implements IStepProgressor.Position
        Public Property StepValue As Integer = 1 Implements IStepProgressor.StepValue
        Public Property Animation As Integer Implements IAnimationProgressor.Animation
        Public Sub Show() Implements IProgressor.Show
            Visible = True
        End Sub
        Public Sub Hide() Implements IProgressor.Hide
            Visible = False
        End Sub
        Public Sub [Step]() Implements IStepProgressor.Step
            Position = Math.Min(MaxRange, Position + StepValue)
        End Sub
        Public Sub [Stop]() Implements IAnimationProgressor.Stop
        End Sub
    End Class

    Public Interface IStatusBar
        Property Message(ByVal pane As Integer) As String
        ReadOnly Property ProgressBar As IStepProgressor
        ReadOnly Property ProgressAnimation As IAnimationProgressor
        Property Visible As Boolean
        Sub StepProgressBar()
    End Interface

    ''' <summary>The application's status bar as data (the map side hands it out).</summary>
    Public Class StatusBarStandIn
        Implements IStatusBar
        Private ReadOnly m_messages As New Dictionary(Of Integer, String)
        Private ReadOnly m_bar As New StepProgressorStandIn()
        Private ReadOnly m_anim As New StepProgressorStandIn()
        Public Property Message(ByVal pane As Integer) As String Implements IStatusBar.Message
            Get
                Dim s As String = Nothing
                m_messages.TryGetValue(pane, s)
                Return s
            End Get
            Set(ByVal value As String)
                m_messages(pane) = value
            End Set
        End Property
        Public ReadOnly Property ProgressBar As IStepProgressor Implements IStatusBar.ProgressBar
            Get
                Return m_bar
            End Get
        End Property
        Public ReadOnly Property ProgressAnimation As IAnimationProgressor Implements IStatusBar.ProgressAnimation
            Get
                Return m_anim
            End Get
        End Property
        Public Property Visible As Boolean = True Implements IStatusBar.Visible
        Public Sub StepProgressBar() Implements IStatusBar.StepProgressBar
            m_bar.Step()
        End Sub
    End Class

    Public Interface ITrackCancel
        Property CancelOnClick As Boolean
        Property CancelOnKeyPress As Boolean
        Property Progressor As IProgressor
        Function [Continue]() As Boolean
        Sub Cancel()
        Sub Reset()
    End Interface

    '---------------- extensions

    Public Interface IExtension
        ReadOnly Property Name As String
        Sub Startup(ByRef initializationData As Object)
        Sub Shutdown()
    End Interface

    Public Interface IExtensionConfig
        ReadOnly Property Description As String
        Property State As esriExtensionState
    End Interface

    Public Interface IExtensionManager
        ReadOnly Property ExtensionCount As Integer
        ReadOnly Property Extension(ByVal index As Integer) As Object
        Function FindExtension(ByVal nameOrID As Object) As Object
    End Interface

    Public Interface IExtensionManagerAdmin
        Sub AddExtension(ByVal ExtensionCLSID As UID, ByRef initializationData As Object)
    End Interface

    ''' <summary>Holds extension objects, made from the class named by the UID (a type name or ProgId).</summary>
    Public Class ExtensionManager
        Implements IExtensionManager, IExtensionManagerAdmin
        Private ReadOnly m_ext As New List(Of Object)
        Public ReadOnly Property ExtensionCount As Integer Implements IExtensionManager.ExtensionCount
            Get
                Return m_ext.Count
            End Get
        End Property
        Public ReadOnly Property Extension(ByVal index As Integer) As Object Implements IExtensionManager.Extension
            Get
                Return m_ext(index)
            End Get
        End Property
        Public Function FindExtension(ByVal nameOrID As Object) As Object Implements IExtensionManager.FindExtension
            Dim key As String = If(TypeOf nameOrID Is UID, CStr(DirectCast(nameOrID, UID).Value), CStr(nameOrID))
            For Each e As Object In m_ext
                Dim t As Type = e.GetType()
                If String.Equals(t.FullName, key, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(t.Name, key, StringComparison.OrdinalIgnoreCase) Then Return e
                If TypeOf e Is IExtension AndAlso String.Equals(DirectCast(e, IExtension).Name, key, StringComparison.OrdinalIgnoreCase) Then Return e
                Dim g = t.GetCustomAttributes(GetType(System.Runtime.InteropServices.GuidAttribute), False)
                If g.Length > 0 AndAlso key.Trim("{"c, "}"c).Equals(DirectCast(g(0), System.Runtime.InteropServices.GuidAttribute).Value, StringComparison.OrdinalIgnoreCase) Then Return e
                Dim p = t.GetCustomAttributes(GetType(System.Runtime.InteropServices.ProgIdAttribute), False)
                If p.Length > 0 AndAlso key.Equals(DirectCast(p(0), System.Runtime.InteropServices.ProgIdAttribute).Value, StringComparison.OrdinalIgnoreCase) Then Return e
            Next
            Return Nothing
        End Function
        Public Sub AddExtension(ByVal ExtensionCLSID As UID, ByRef initializationData As Object) Implements IExtensionManagerAdmin.AddExtension
            Dim t As Type = ObjectFactory.FindType(CStr(ExtensionCLSID.Value))
            If t Is Nothing Then Throw New ArgumentException("No extension class " & CStr(ExtensionCLSID.Value))
            Dim e As Object = Activator.CreateInstance(t)
            If TypeOf e Is IExtension Then DirectCast(e, IExtension).Startup(initializationData)
            m_ext.Add(e)
        End Sub
    End Class

    ''' <summary>Finds a loaded class by full name, name, ProgId or Guid (there is no COM registry here).</summary>
    Public NotInheritable Class ObjectFactory
        Implements IObjectFactory
        Public Function Create(ByVal progID As String) As Object Implements IObjectFactory.Create
            Dim t As Type = FindType(progID)
            If t Is Nothing Then Throw New ArgumentException("No class " & progID)
            Return Activator.CreateInstance(t)
        End Function
        Friend Shared Function FindType(ByVal key As String) As Type
            If String.IsNullOrEmpty(key) Then Return Nothing
            Dim k As String = key.Trim("{"c, "}"c)
            For Each a In AppDomain.CurrentDomain.GetAssemblies()
                Dim types As Type()
                Try
                    types = a.GetTypes()
                Catch ex As Reflection.ReflectionTypeLoadException
                    types = ex.Types.Where(Function(x) x IsNot Nothing).ToArray()
                End Try
                For Each t In types
                    If t.IsAbstract OrElse t.IsInterface Then Continue For
                    If String.Equals(t.FullName, key, StringComparison.OrdinalIgnoreCase) Then Return t
                    For Each att In t.GetCustomAttributes(False)
                        If TypeOf att Is System.Runtime.InteropServices.ProgIdAttribute AndAlso String.Equals(DirectCast(att, System.Runtime.InteropServices.ProgIdAttribute).Value, key, StringComparison.OrdinalIgnoreCase) Then Return t
                        If TypeOf att Is System.Runtime.InteropServices.GuidAttribute AndAlso String.Equals(DirectCast(att, System.Runtime.InteropServices.GuidAttribute).Value, k, StringComparison.OrdinalIgnoreCase) Then Return t
                    Next
                Next
            Next
            Return Nothing
        End Function
    End Class

    '---------------- zip archives

    Public Interface IZipArchive
        Sub CreateArchive(ByVal ArchiveName As String)
        Sub AddFile(ByVal FileName As String)
        Sub CloseArchive()
    End Interface

    ''' <summary>A zip archive written with System.IO.Compression (files go in under their own names).</summary>
    Public Class ZipArchive
        Implements IZipArchive
        Private m_name As String
        Private ReadOnly m_files As New List(Of String)
        Public Sub CreateArchive(ByVal ArchiveName As String) Implements IZipArchive.CreateArchive
            m_name = ArchiveName
            m_files.Clear()
            If IO.File.Exists(ArchiveName) Then IO.File.Delete(ArchiveName)
        End Sub
        Public Sub AddFile(ByVal FileName As String) Implements IZipArchive.AddFile
            If Not IO.File.Exists(FileName) Then Throw New IO.FileNotFoundException(FileName)
            m_files.Add(FileName)
        End Sub
        Public Sub CloseArchive() Implements IZipArchive.CloseArchive
            If m_name Is Nothing Then Return
            Dim mode As IO.FileMode = If(IO.File.Exists(m_name), IO.FileMode.Open, IO.FileMode.Create)
            Using fs As New IO.FileStream(m_name, mode), zip As New IO.Compression.ZipArchive(fs, IO.Compression.ZipArchiveMode.Update)
                For Each f In m_files
                    Dim e = zip.GetEntry(IO.Path.GetFileName(f))
                    If e IsNot Nothing Then e.Delete()
                    e = zip.CreateEntry(IO.Path.GetFileName(f))
                    Using s = e.Open(), src = IO.File.OpenRead(f)
                        src.CopyTo(s)
                    End Using
                Next
            End Using
            m_files.Clear()
            m_name = Nothing
        End Sub
    End Class

End Namespace

Namespace ESRI.ArcGIS.Display

    ''' <summary>Stand-in cancel tracker: keeps its progressor and answers Continue until cancelled.</summary>
    Public Class CancelTracker
        Implements ESRI.ArcGIS.esriSystem.ITrackCancel
        Private m_cancelled As Boolean
        Public Property CancelOnClick As Boolean Implements esriSystem.ITrackCancel.CancelOnClick
        Public Property CancelOnKeyPress As Boolean Implements esriSystem.ITrackCancel.CancelOnKeyPress
        Public Property Progressor As esriSystem.IProgressor Implements esriSystem.ITrackCancel.Progressor
        Public Function [Continue]() As Boolean Implements esriSystem.ITrackCancel.Continue
            Return Not m_cancelled
        End Function
        Public Sub Cancel() Implements esriSystem.ITrackCancel.Cancel
            m_cancelled = True
        End Sub
        Public Sub Reset() Implements esriSystem.ITrackCancel.Reset
            m_cancelled = False
        End Sub
    End Class


End Namespace
