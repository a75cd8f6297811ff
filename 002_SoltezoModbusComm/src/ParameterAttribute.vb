' Holds the descriptive data for one parameter as plain get/set properties, with no checks and no
' logic linking one field to another. A new instance starts with Nothing strings, zero numbers,
' False and two empty dictionaries. Callers fill it by assigning properties after construction.
' The class is hidden from COM, and only code in the same assembly can construct it.
Imports System
Imports System.Collections.Generic
Imports System.Runtime.InteropServices

''' <summary>
'''   Parameter attribute
''' </summary>
<ComVisible(False)> _
Class ParameterAttribute

    ''' <summary>
    ''' The constructor does no work. Each field keeps its initializer value until a caller assigns
    ''' the matching property.
    ''' </summary>
    Friend Sub New()
    End Sub

    ''' <summary>
    '''  Name
    ''' </summary>
    Public Property Name() As [String]
        Get
            Return mName
        End Get
        Set(ByVal value As [String])
            mName = value
        End Set
    End Property
    ''' <summary>
    ''' Stays Nothing until set, and nothing here supplies a default. Code reading Name, or the
    ''' other string properties, must allow for Nothing.
    ''' </summary>
    Private mName As [String] = Nothing

    ''' <summary>
    '''  Descriptor
    ''' </summary>
    Public Property Descriptor() As [String]
        Get
            Return mDescriptor
        End Get
        Set(ByVal value As [String])
            mDescriptor = value
        End Set
    End Property
    Private mDescriptor As [String] = Nothing


    ''' <summary>
    '''  Status
    ''' </summary>
    Public Property Status() As [String]
        Get
            Return mStatus
        End Get
        Set(ByVal value As [String])
            mStatus = value
        End Set
    End Property
    Private mStatus As [String] = Nothing

    ''' <summary>
    '''  Read
    ''' </summary>
    Public Property Read() As Integer
        Get
            Return mRead
        End Get
        Set(ByVal value As Integer)
            mRead = value
        End Set
    End Property
    ''' <summary>
    ''' Read and Write are stored with no range check, and 0 is what a new instance reports.
    ''' </summary>
    Private mRead As Integer = 0

    ''' <summary>
    '''  Write
    ''' </summary>
    Public Property Write() As Integer
        Get
            Return mWrite
        End Get
        Set(ByVal value As Integer)
            mWrite = value
        End Set
    End Property
    Private mWrite As Integer = 0

    ''' <summary>
    '''  Lower Range
    ''' </summary>
    Public Property LowerRange() As Decimal
        Get
            Return mLowerRange
        End Get
        Set(ByVal value As Decimal)
            mLowerRange = value
        End Set
    End Property
    ''' <summary>
    ''' LowerRange and UpperRange are stored independently. Nothing checks their order, so setting
    ''' 10 as lower and 5 as upper is kept as given.
    ''' </summary>
    Private mLowerRange As Decimal = 0


    ''' <summary>
    '''  Upper Range
    ''' </summary>
    Public Property UpperRange() As Decimal
        Get
            Return mUpperRange
        End Get
        Set(ByVal value As Decimal)
            mUpperRange = value
        End Set
    End Property
    Private mUpperRange As Decimal = 0

    ''' <summary>
    '''  Unit
    ''' </summary>
    Public Property Unit() As [String]
        Get
            Return mUnit
        End Get
        Set(ByVal value As [String])
            mUnit = value
        End Set
    End Property
    Private mUnit As [String] = Nothing

    ''' <summary>
    '''  UnitList
    ''' </summary>
    Public Property UnitList() As IDictionary(Of [String], UInteger)
        Get
            Return mUnitList
        End Get
        Set(ByVal value As IDictionary(Of [String], UInteger))
            ' The setter keeps the caller's dictionary reference. Later changes the caller makes
            ' to that dictionary show through UnitList, and assigning Nothing replaces the empty
            ' default.
            mUnitList = value
        End Set
    End Property
    ''' <summary>
    ''' Each instance gets its own empty dictionary, so adding an entry to one object's UnitList
    ''' leaves other instances unchanged.
    ''' </summary>
    Private mUnitList As IDictionary(Of [String], UInteger) = New Dictionary(Of [String], UInteger)()

    ''' <summary>
    '''  Value Type
    ''' </summary>
    Public Property ValueType() As [String]
        Get
            Return mValueType
        End Get
        Set(ByVal value As [String])
            mValueType = value
        End Set
    End Property
    Private mValueType As [String] = Nothing

    ''' <summary>
    '''  Byte Length
    ''' </summary>
    Public Property ByteLength() As Integer
        Get
            Return mByteLength
        End Get
        Set(ByVal value As Integer)
            mByteLength = value
        End Set
    End Property
    ''' <summary>
    ''' ByteLength is not derived from ValueType. The caller must keep the two consistent.
    ''' </summary>
    Private mByteLength As Integer = 0

    ''' <summary>
    '''  Display Format
    ''' </summary>
    Public Property DisplayFormat() As [String]
        Get
            Return mDisplayFormat
        End Get
        Set(ByVal value As [String])
            mDisplayFormat = value
        End Set
    End Property
    Private mDisplayFormat As [String] = Nothing

    ''' <summary>
    '''   value list 
    ''' </summary>
    Public Property ValueList() As IDictionary(Of [String], UInteger)
        Get
            Return mValueList
        End Get
        Set(ByVal value As IDictionary(Of [String], UInteger))
            mValueList = value
        End Set
    End Property
    ''' <summary>
    ''' Like UnitList, each instance gets its own empty dictionary here. The setter can replace it
    ''' with a caller's shared dictionary or with Nothing.
    ''' </summary>
    Private mValueList As IDictionary(Of [String], UInteger) = New Dictionary(Of [String], UInteger)()

    ''' <summary>
    '''   is Variant
    ''' </summary>
    Public Property IsVariant() As Boolean
        Get
            Return mIsVariant
        End Get
        Set(ByVal value As Boolean)
            mIsVariant = value
        End Set
    End Property
    Private mIsVariant As Boolean = False
End Class
