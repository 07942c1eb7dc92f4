Imports System.ComponentModel
Imports System.Runtime.InteropServices

<ComVisible(False), LicenseProvider(GetType(LicenseProviderForMuPAL))> _
Partial Public NotInheritable Class MuPAL
    Implements IComparable(Of MuPAL), IEquatable(Of MuPAL), IComparable, IFormattable

#Region "Definitions"


    Public Enum Base As Integer
        Dec = 0
        Hex = 1
        Bin = 2
    End Enum


#End Region


#Region "Members"

    Private Shared mupalAssemblyInfo As Reflection.Assembly

    ''' <summary>
    ''' Holds this instance's value as text.
    ''' </summary>
    Private str As String

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Runs once, before the first instance or shared member is used.
    ''' </summary>
    Shared Sub New()
        InitializeShared()
    End Sub

    Public Sub New()
        Initialize()
    End Sub

    Public Sub New(ByVal s As String)
        Me.SetValue(s)
    End Sub

    Public Sub New(ByVal arr As Byte())
        Me.SetValue(arr)
    End Sub

    Public Sub New(ByVal m As MuPAL)
        Me.SetValue(m)
    End Sub

    ''' <summary>
    ''' The base is passed on as its integer value: Dec 0, Hex 1, Bin 2.
    ''' </summary>
    Public Sub New(ByVal s As String, ByVal base As Base)
        Me.SetValue(s, CInt(base))
    End Sub

#End Region

    Partial Friend NotInheritable Class StaticDefaults
        Friend Shared DefaultBase As Integer

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Fills DefaultBase on first access to this class.
        ''' </summary>
        Shared Sub New()
            InitializeDefaults()
        End Sub
    End Class

End Class
