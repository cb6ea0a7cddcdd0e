' Holds the settings of one attachment as plain read/write properties: its type, format, file
' name, linked field, inline text, page index and what it is attached to. The Attachments
' collection sets Parent when the item is added and reads Key for its duplicate check, so these
' two members stay Friend rather than public.
Option Strict On
Option Explicit On


''' <summary>
''' The ComClass attribute exposes the class to COM under these three GUIDs, and the constants below
''' repeat them so code can read them; keep both in step.
''' </summary>
<Microsoft.VisualBasic.ComClass("1A86D542-2006-4bf8-B2C8-A05B5162A499", "9AC88A5F-2006-4b84-9637-166CE8255867", "D514DB08-2006-4806-A1CB-017507E9D525")> _
Public Class Attachment
    Public Const ClassId As String = "1A86D542-2006-4bf8-B2C8-A05B5162A499"
    Public Const InterfaceId As String = "9AC88A5F-2006-4b84-9637-166CE8255867"
    Public Const EventsId As String = "D514DB08-2006-4806-A1CB-017507E9D525"

    Private _PageIndex As Integer
    ''' <summary>
    ''' Att_Types, Att_Format and Att_To are enums of the EFAST module, reachable here without
    ''' qualification because module members are visible throughout the project.
    ''' </summary>
    Private _Attachment_Type As Att_Types
    Private _FileName As String
    Private _Field As String
    Private _AttText As String
    Private _Attachment_Format As Att_Format
    Private _AttachTo As Att_To
    Public Property Attachment_Format() As Att_Format
        Get
            Return _Attachment_Format
        End Get
        Set(ByVal value As Att_Format)
            _Attachment_Format = value
        End Set
    End Property
    Public Property AttText() As String
        Get
            Return _AttText
        End Get
        Set(ByVal value As String)
            _AttText = value
        End Set
    End Property
    Public Property Field() As String
        Get
            Return _Field
        End Get
        Set(ByVal value As String)
            _Field = value
        End Set
    End Property
    Public Property FileName() As String
        Get
            Return _FileName
        End Get
        Set(ByVal value As String)
            _FileName = value
        End Set
    End Property
    Public Property Attachment_Type() As Att_Types
        Get
            Return _Attachment_Type
        End Get
        Set(ByVal value As Att_Types)
            _Attachment_Type = value
        End Set
    End Property
    Public Property PageIndex() As Integer
        Get
            Return _PageIndex
        End Get
        Set(ByVal value As Integer)
            _PageIndex = value
        End Set
    End Property
    Public Property AttachTo() As Att_To
        Get
            Return _AttachTo
        End Get
        Set(ByVal value As Att_To)
            _AttachTo = value
        End Set
    End Property

    Private _Parent As Object
    Friend Property Parent() As Object
        Get
            Return _Parent
        End Get
        Set(ByVal value As Object)
            _Parent = value
        End Set
    End Property
    Dim _Key As String


    Friend Function Key() As String
        Return _Key
    End Function
End Class
