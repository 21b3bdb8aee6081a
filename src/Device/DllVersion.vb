' Holds the file version, product version and name of one DLL. These are set once in the
' constructor and exposed through read-only properties; DeviceFactory.DllVersion returns a
' collection of them.
Namespace Obdedex.MeasurementFramework.Device
    Public Class DllVersion

        ''' <summary>
        ''' Arguments are stored as given with no checks, so a Nothing name or version comes back
        ''' from the properties unchanged.
        ''' </summary>
        Public Sub New(fileVersion As Version, productVersion As Version, name As String)
            Me._fileVersion = fileVersion
            Me._productVersion = productVersion
            Me._name = name
        End Sub

        Public ReadOnly Property [FileVersion]() As Version
            Get
                Return Me._fileVersion
            End Get
        End Property
        Private _fileVersion As Version

        Public ReadOnly Property [Name]() As String
            Get
                Return Me._name
            End Get
        End Property
        Private _name As String

        Public ReadOnly Property [ProductVersion]() As Version
            Get
                Return Me._productVersion
            End Get
        End Property
        Private _productVersion As Version
    End Class
End Namespace
