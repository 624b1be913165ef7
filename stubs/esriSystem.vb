' Stand-in for ArcObjects' esriSystem library and stdole's IUnknown (ArcGIS Desktop, a host program no
' machine here has): property sets, object copy, UID, unit conversion.
Namespace stdole
    ''' <summary>Marker for COM objects handed around as IUnknown.</summary>
    Public Interface IUnknown
    End Interface
End Namespace

Namespace ESRI.ArcGIS.esriSystem

    ''' <summary>
    ''' ArcObjects' esriUnits also has esriUnknownUnits (0) and esriDecimalDegrees (11); this stub
    ''' leaves both out, which is why 12 follows 10, and neither could be passed to the converter
    ''' below.
    ''' </summary>
    Public Enum esriUnits
        esriInches = 1
        esriPoints = 2
        esriFeet = 3
        esriYards = 4
        esriMiles = 5
        esriNauticalMiles = 6
        esriMillimeters = 7
        esriCentimeters = 8
        esriMeters = 9
        esriKilometers = 10
        esriDecimeters = 12
    End Enum

    Public Interface IClone
        Function Clone() As IClone
    End Interface

    Public Interface IPropertySet
        ReadOnly Property Count As Integer
        Function GetProperty(ByVal Name As String) As Object
        Sub SetProperty(ByVal Name As String, ByVal Value As Object)
        Sub RemoveProperty(ByVal Name As String)
        Sub GetAllProperties(ByRef Names As Object, ByRef Values As Object)
    End Interface

    ''' <summary>Named values in the order they were first set; names compare without regard to case.</summary>
    Public Class PropertySet
        Implements IPropertySet, IClone, stdole.IUnknown

        Private ReadOnly m_Names As New List(Of String)
        Private ReadOnly m_Values As New List(Of Object)

        Private Function IndexOf(ByVal Name As String) As Integer
            Return m_Names.FindIndex(Function(n) String.Equals(n, Name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public ReadOnly Property Count As Integer Implements IPropertySet.Count
            Get
                Return m_Names.Count
            End Get
        End Property

        Public Function GetProperty(ByVal Name As String) As Object Implements IPropertySet.GetProperty
            Dim i As Integer = IndexOf(Name)
            If i < 0 Then Throw New ArgumentException("Property not found: " & Name)
            Return m_Values(i)
        End Function

        Public Sub SetProperty(ByVal Name As String, ByVal Value As Object) Implements IPropertySet.SetProperty
            Dim i As Integer = IndexOf(Name)
            If i < 0 Then
                m_Names.Add(Name)
                m_Values.Add(Value)
            Else
                m_Values(i) = Value
            End If
        End Sub

        Public Sub RemoveProperty(ByVal Name As String) Implements IPropertySet.RemoveProperty
            Dim i As Integer = IndexOf(Name)
            If i < 0 Then Return
            m_Names.RemoveAt(i)
            m_Values.RemoveAt(i)
        End Sub

        Public Sub GetAllProperties(ByRef Names As Object, ByRef Values As Object) Implements IPropertySet.GetAllProperties
            Names = m_Names.ToArray()
            Values = m_Values.ToArray()
        End Sub

        ''' <summary>A deep copy: nested property sets and other clonable values are copied too.</summary>
        Public Function Clone() As IClone Implements IClone.Clone
            Dim pCopy As New PropertySet
            For i As Integer = 0 To m_Names.Count - 1
                Dim v As Object = m_Values(i)
                If TypeOf v Is IClone Then v = CType(v, IClone).Clone()
                pCopy.SetProperty(m_Names(i), v)
            Next
            Return pCopy
        End Function
    End Class

    Public Interface IObjectCopy
        Function Copy(ByVal pInObject As Object) As Object
    End Interface

    Public Class ObjectCopy
        Implements IObjectCopy

        Public Function Copy(ByVal pInObject As Object) As Object Implements IObjectCopy.Copy
            ' Copies only through IClone, so a value that lacks it fails the cast with
            ' InvalidCastException; ArcObjects' ObjectCopy instead writes the object to a stream
            ' through its persistence interfaces and reads a new one back.
            Return CType(pInObject, IClone).Clone()
        End Function
    End Class

    Public Class UID
        Public Property Value As Object

        Public Sub Generate()
            Value = "{" & Guid.NewGuid().ToString().ToUpperInvariant() & "}"
        End Sub
    End Class

    Public Interface IUnitConverter
        Function ConvertUnits(ByVal dValue As Double, ByVal inUnits As esriUnits, ByVal outUnits As esriUnits) As Double
    End Interface

    Public Class UnitConverterClass
        Implements IUnitConverter

        ''' <summary>Length of one unit in meters.</summary>
        Private Shared Function Meters(ByVal units As esriUnits) As Double
            Select Case units
                Case esriUnits.esriInches : Return 0.0254
                Case esriUnits.esriPoints : Return 0.0254 / 72
                Case esriUnits.esriFeet : Return 0.3048
                Case esriUnits.esriYards : Return 0.9144
                Case esriUnits.esriMiles : Return 1609.344
                Case esriUnits.esriNauticalMiles : Return 1852
                Case esriUnits.esriMillimeters : Return 0.001
                Case esriUnits.esriCentimeters : Return 0.01
                Case esriUnits.esriDecimeters : Return 0.1
                Case esriUnits.esriMeters : Return 1
                Case esriUnits.esriKilometers : Return 1000
            End Select
            Throw New ArgumentException("Units cannot be converted: " & units.ToString())
        End Function

        Public Function ConvertUnits(ByVal dValue As Double, ByVal inUnits As esriUnits, ByVal outUnits As esriUnits) As Double Implements IUnitConverter.ConvertUnits
            If inUnits = outUnits Then Return dValue
            Return dValue * Meters(inUnits) / Meters(outUnits)
        End Function
    End Class

    Public Class UnitConverter
        Inherits UnitConverterClass
    End Class

End Namespace
