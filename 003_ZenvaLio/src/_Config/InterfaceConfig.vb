' Declares CConfig's disposal, its shared state and the contract that each file format implements.
' The loader held in oFile is wired through WithEvents, so reassigning it also moves the
' _evArrayInsert handler to the new object.
Namespace _Config
Partial Public Class CConfig : Implements IDisposable

#Region "- Destructor -"

    Private disposed As Boolean

    ''' <summary>
    ''' Destructor
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Dispose the current object instance
    ''' </summary>
    Private Sub Dispose(ByVal disposing As Boolean)

        ' The disposed flag makes Local_Finalize run only once, however often Dispose is called.
        If Not disposed Then
            If disposing Then
            End If
            Local_Finalize()
            disposed = True
        End If

    End Sub

#End Region

#Region "- Declaration -"

    Public Event _evFileChanged As _evFileChangedEventHandler

    Private Const MAX_HEADER_BLOCK_TO_ADD As Integer = 50
    Private Const MAX_DETAIL_BLOCK_TO_ADD As Integer = 50

    Private stPrivate As S_Private

    Private WithEvents oFileCheck As _File.CFileWatcher = Nothing
    Private WithEvents oFile As InterfaceConfig = Nothing

#End Region

#Region "- Interface -"

    Friend Interface InterfaceConfig

        ''' <summary>
        ''' Loaders raise this once per value. iIndexHeader is -1 for a section's first value, and
        ''' the index the handler writes back is passed with the rest of that section.
        ''' </summary>
        Event _evArrayInsert(ByVal Header As String, ByVal Detail As String, ByVal Value As String, ByRef iIndexHeader As Int64, ByVal iIndexDetail As Int64)

        Property _Delimiter As String
        Property _IsFilename As Boolean

        Function _Load(ByVal Filename As String, ByVal oEncoding As System.Text.Encoding) As Boolean
        ''' <summary>
        ''' Filename is ByRef so the XML format can hand back the written text in memory mode.
        ''' </summary>
        Function _Save(ByRef Filename As String, ByVal oEncoding As System.Text.Encoding, ByVal vHeader As List(Of C_Header)) As Boolean

        Class C_Header

            Public Text As String
            ''' <summary>
            ''' Each header starts with its own empty detail list.
            ''' </summary>
            Public vDetail As New List(Of C_Detail)

            Public Sub New()
            End Sub

            Public Sub New(ByVal sText As String)
                Text = sText
            End Sub

        End Class

        Class C_Detail

            Public Text As String
            Public Value As String

            Public Sub New()
            End Sub

            Public Sub New(ByVal sText As String, ByVal sValue As String)
                Text = sText
                Value = sValue
            End Sub

        End Class

    End Interface

#End Region

#Region "- Structure -"

    Private Structure S_Private
        Public Filename As String
        Public FileType As EnumFileType
        Public WhenWrite As EnumWhenWriteMode

        Public oEncoding As System.Text.Encoding

        ''' <summary>
        ''' Index at which searches for headers by name begin; 0 searches the whole list.
        ''' </summary>
        Public HeaderSelect As Int64
        Public vHeader As List(Of InterfaceConfig.C_Header)
        Public oFileChanged As S_FileChanged
        Public oFileInfo As S_FileInfo


        Public CheckFileMode As _File.CFileWatcher.EnumMode
        Public CheckFileInterval As Int64

        Public Delimiter As String
    End Structure


    Private Structure S_FileChanged
        Public bCheck As Boolean
        ''' <summary>
        ''' bChanged marks a reload as pending for the next access; Freeze mutes watcher notices
        ''' around a save.
        ''' </summary>
        Public bChanged As Boolean
        Public Freeze As EnumFreeze
    End Structure

    Private Structure S_FileInfo
        Public bModified As Boolean

        Public HeaderPosition As S_FileInfoDetail
        ''' <summary>
        ''' Cached header and detail positions from the last lookup; Index -1 means none.
        ''' </summary>
        Public DetailPosition As S_FileInfoDetail
    End Structure

    Private Structure S_FileInfoDetail
        Public Index As Int64
        Public Value As String
    End Structure

#End Region

#Region "- Enumeration -"

    Private Enum EnumFreeze
        None = 0
        ''' <summary>
        ''' Start ignores notices during a write; End drops the next notice and returns to None.
        ''' </summary>
        Start
        [End]
    End Enum

#End Region

End Class
End Namespace
