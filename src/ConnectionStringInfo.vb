' Holds the parts of a connection string: provider, data source, extra key/value properties and a
' database file path. SetFilePathParameter replaces the "{FilePath}" placeholder in the data
' source and in every property value with DataBaseFilePath, so that path must be set before the
' call.
Option Explicit On

<Serializable()> _
Public Class ConnectionStringInfo
    Public Sub New()
    End Sub


#Region " Public Constants "
    Public Const ProviderKey As String = "Provider"
    Public Const DataSourceKey As String = "Data Source"
    Public Const FilePathParameter As String = "{FilePath}"
#End Region

#Region " Public Methods "
    Public Sub AddConnectionProperty(ByVal key As String, ByVal value As String)
        ' Entries with a Nothing key or value are skipped without notice. A key that is already
        ' present makes Hashtable.Add throw an ArgumentException.
        If Not key Is Nothing And (Not value Is Nothing) Then
            _properties.Add(key, value)
        End If
    End Sub

    Public Sub SetFilePathParameter()
        ' The keys are copied first because assigning through the Hashtable indexer while
        ' enumerating its Keys would invalidate the enumerator.
        Dim collKeys As New ArrayList(_properties.Keys)
        ' The replacement is one-way: once the placeholder is gone, a later call with another path
        ' changes nothing. For example, "{FilePath}\app.mdb" with the path "C:\data" becomes
        ' "C:\data\app.mdb".
        _dataSource = _dataSource.Replace(FilePathParameter, _dataBaseFilePath)
        For Each key As String In collKeys
            _properties(key) = CType(_properties(key), String).Replace(FilePathParameter, _dataBaseFilePath)
        Next
    End Sub
#End Region

#Region " Private instance members "
    Private _providerName As String = String.Empty
    Private _dataSource As String = String.Empty
    Private _properties As New Hashtable
    Private _dataBaseFilePath As String = String.Empty

#End Region

#Region " Public instance properties "
    Public Property DataSource() As String
        Get
            Return _dataSource
        End Get
        Set(ByVal Value As String)
            ' Each setter rejects Nothing, so the fields never hold Nothing and the Replace calls
            ' in SetFilePathParameter cannot fail on them.
            If Value Is Nothing Then
                Throw New ArgumentNullException("DataSource")
            Else : _dataSource = Value
            End If
        End Set
    End Property

    Public Property ProviderName() As String
        Get
            Return _providerName
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then
                Throw New ArgumentNullException("ProviderName")
            Else : _providerName = Value
            End If
        End Set
    End Property

    Public ReadOnly Property Properties() As Hashtable
        Get
            Return _properties
        End Get
    End Property

    Public Property DataBaseFilePath() As String
        Get
            Return _dataBaseFilePath
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then
                Throw New ArgumentNullException("DataBaseFilePath")
            Else : _dataBaseFilePath = Value
            End If
        End Set
    End Property
#End Region


End Class
