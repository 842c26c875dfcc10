Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' XmlSerializer writes the public read-write properties below. The resulting XML is stored either
''' as plain text or base64-encoded.
''' </summary>
<Serializable()> _
Public Class License

    ''' <summary>
    ''' Throws when the file is missing. Otherwise it delegates to the stream overload, whose
    ''' StreamReader closes the stream.
    ''' </summary>
    Public Shared Function Load(filename As String) As License
        If System.IO.File.Exists(filename) Then
            Using fs As FileStream = System.IO.File.Open(filename, FileMode.Open)
                Return Load(fs)
            End Using
        Else
            Throw New Exception(String.Format("Filename {0} does not exist", filename))
        End If
    End Function

    ''' <summary>
    ''' Accepts either raw XML, recognised by a leading "&lt;?" declaration, or the base64 text that
    ''' Save and AsBase64 produce. Bad base64, or XML that does not deserialize, returns a default
    ''' License with IsValid False instead of throwing.
    ''' </summary>
    Public Shared Function Load(base64stream As Stream) As License
        Dim serializer As New XmlSerializer(GetType(License))
        Using sr As New StreamReader(base64stream)
            Dim strbase64 As String = sr.ReadToEnd()
            Try
                ' Raw XML is turned back into bytes as UTF-8; base64 input decodes straight to the
                ' serialized bytes.
                Dim DecodedFromBase64() As Byte = If(strbase64.StartsWith("<?"), System.Text.Encoding.UTF8.GetBytes(strbase64), Convert.FromBase64String(strbase64))

                Using ms As New MemoryStream(DecodedFromBase64)
                    ms.Seek(0, SeekOrigin.Begin)
                    ' XmlSerializer runs the parameterless constructor first, so elements absent
                    ' from the XML keep their constructor defaults, including IsValid True.
                    Return CType(serializer.Deserialize(ms), License)
                End Using

            Catch ex As Exception
                Return New License() With {.IsValid = False}

            End Try

        End Using

    End Function

    ''' <summary>
    ''' FileMode.Create replaces any existing file. The file holds only the base64 text, which the
    ''' stream overload of Load reads back.
    ''' </summary>
    Public Sub Save(filename As String)
        Dim serializer As New XmlSerializer(GetType(License))
        Using ms As New MemoryStream()
            serializer.Serialize(ms, Me)
            ms.Seek(0, SeekOrigin.Begin)
            Using fs As FileStream = System.IO.File.Open(filename, FileMode.Create)
                Using sw As New StreamWriter(fs)
                    sw.Write(Convert.ToBase64String(ms.ToArray))
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Produces the same base64 text Save writes, for callers that keep the license somewhere other
    ''' than a file.
    ''' </summary>
    Public Function AsBase64() As String
        Using ms As New MemoryStream()
            Dim serializer As New XmlSerializer(GetType(License))
            serializer.Serialize(ms, Me)
            ms.Seek(0, SeekOrigin.Begin)
            Return ToBase64(ms.ToArray)
        End Using
    End Function

#Region "Private members: "
    ''' <summary>
    ''' Dates and seat counts are kept as text; LicenseHelper parses them when it builds a
    ''' BmsLicense.
    ''' </summary>
    Private _IsValid As Boolean
    Private _Company As String
    Private _DbId As String
    Private _Expiry As String
    Private _MaintExpiry As String
    Private _Modules As String
    Private _LoginSeats As String
    Private _TechSeats As String
    Private _SaleSeats As String
    Private _IsTrial As Boolean
    Private _HardwareID As String

#End Region

#Region "Public Properties: "

    Public Property IsValid As Boolean
        Get
            Return _IsValid
        End Get
        Set(value As Boolean)
            _IsValid = value
        End Set
    End Property

    Public Property Company As String
        Get
            Return _Company
        End Get
        Set(value As String)
            _Company = value
        End Set
    End Property

    Public Property DbId As String
        Get
            Return _DbId
        End Get
        Set(value As String)
            _DbId = value
        End Set
    End Property

    Public Property Expiry As String
        Get
            Return _Expiry
        End Get
        Set(value As String)
            _Expiry = value
        End Set
    End Property

    Public Property MaintExpiry As String
        Get
            Return _MaintExpiry
        End Get
        Set(value As String)
            _MaintExpiry = value
        End Set
    End Property

    Public Property Modules As String
        Get
            Return _Modules
        End Get
        Set(value As String)
            _Modules = value
        End Set
    End Property

    Public Property LoginSeats As String
        Get
            Return _LoginSeats
        End Get
        Set(value As String)
            _LoginSeats = value
        End Set
    End Property

    Public Property TechSeats As String
        Get
            Return _TechSeats
        End Get
        Set(value As String)
            _TechSeats = value
        End Set
    End Property

    Public Property SaleSeats As String
        Get
            Return _SaleSeats
        End Get
        Set(value As String)
            _SaleSeats = value
        End Set
    End Property

    Public Property IsTrial As Boolean
        Get
            Return _IsTrial
        End Get
        Set(value As Boolean)
            _IsTrial = value
        End Set
    End Property

    Public Property HardwareID As String
        Get
            Return _HardwareID
        End Get
        Set(value As String)
            _HardwareID = value
        End Set
    End Property

#End Region

#Region "  Constructor  "
    ''' <summary>
    ''' Every string starts as "" rather than Nothing, so LicenseHelper can call ToString on the
    ''' fields of a default object. IsValid starts True, so within these files only Load's failure
    ''' path or a False value in the XML marks a license invalid.
    ''' </summary>
    Public Sub New()
        IsValid = True
        Company = ""
        DbId = ""
        Expiry = ""
        MaintExpiry = ""
        Modules = ""
        LoginSeats = ""
        TechSeats = ""
        SaleSeats = ""
        IsTrial = False
        HardwareID = ""

    End Sub

#End Region

End Class
