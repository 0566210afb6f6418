' Holds one set of pit data as plain read-write properties with no logic of its own.
Imports RMFreeCore
Imports RMFreeCore.Data
Imports RMFreeCore.Data.Blocks
Imports RMFreeCore.Data.Infrastructure
Imports SharpDX.Direct2D1

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Xml.Serialization


Imports RecMin
Imports QuavaRex.PitOptimization
Imports QuavaRex.BlockReports
Imports QuavaRex.Labels

Imports RMFreeCore.Data.Retrievers
Imports RMFreeCore.Expressions
Imports osr_csharp
Imports SharpDX.Direct2D1.Effects

''' <summary>
''' With no constructor, every reference-type property starts as Nothing until a caller assigns it.
''' </summary>
Public Class PitSnapshot

    Public Property Blocks As List(Of PitBlock)
    ''' <summary>
    ''' Nothing ties the length of Keys to Blocks, Geometry or ExpectedRows, so callers must keep
    ''' them aligned.
    ''' </summary>
    Public Property Keys As BlockDatabaseKey()
    Public Property Geometry As GarmeRen.BlockEntity()
    Public Property Fingerprint As String

    Public Property OutputColumn As DbColumnInfo
    Public Property SizeX As Single
    Public Property SizeY As Single
    Public Property SizeZ As Single
    ''' <summary>
    ''' Values are typed Object, so readers must cast each entry to the type they expect.
    ''' </summary>
    Public Property AllOutput As Dictionary(Of BlockDatabaseKey, Object)

    Public Property ExpectedRows As BlockDatabaseExpectedRow()

End Class
