' Gathers the enumerations, error texts and shared settings used across the program. Because this
' is a Module, its enums and public fields are reachable from other files without qualification,
' which is how Attachment uses Att_Types, Att_Format and Att_To. The error entries are public
' fields rather than constants, so any code can read or reassign them, and like all module fields
' they keep their values for the life of the application.
Option Strict On
Imports System.Text.RegularExpressions
Public Module EFAST

    ''' <summary>
    ''' Values run in even steps from 2 to 32; code that stores or compares these numbers depends on
    ''' them, so existing values must stay unchanged when entries are added.
    ''' </summary>
    Public Enum FormTypes

        Form5500 = 2
        Form5500EZ = 4
        ScheduleA = 6
        ScheduleB = 8
        ScheduleC = 10
        ScheduleD = 12
        ScheduleE = 14
        ScheduleF = 16
        ScheduleH = 18
        ScheduleI = 20
        ScheduleR = 22
        ScheduleG = 24
        ScheduleP = 26
        ScheduleT = 28
        ScheduleSSA = 30
        SystemForms = 32

    End Enum

    Public Enum TransType
        FloppyDisk = 0
        Modem = 1
        MagneticTape = 2
        CDROM = 3
    End Enum

    Public Enum RecordType
        Test = 0
        Live = 1
    End Enum
    Public Enum DraftAlignmentValues
        LeftJustify = 0
        RightJustify = 1
        Center = 2
    End Enum

    Public Enum Direction
        Up = 1
        Down = 2
    End Enum

    ''' <summary>
    ''' No member has the value 2, so a stored 2 maps to no name and its ToString gives the bare
    ''' number.
    ''' </summary>
    Public Enum Att_Types
        ActuarialAttachment = 0
        AccountantsOpinion = 1
        Other = 3
    End Enum

    ''' <summary>
    ''' Attachment.Attachment_Format holds one of these and reads as DOC until set, because DOC is
    ''' the 0 member and enum fields start at 0.
    ''' </summary>
    Public Enum Att_Format
        DOC = 0
        txt = 1
        XLS = 2
        WPD = 3
        PDF = 4
        HTM = 5
        WKx = 6
        TEXT_ATTACHMENT = 7
    End Enum

    ''' <summary>
    ''' Attachment.AttachTo holds one of these and reads as Filing until set, since that member is
    ''' 0.
    ''' </summary>
    Public Enum Att_To
        Filing = 0
        Schedule = 1
        Page = 2
        Field = 3
    End Enum

    ''' <summary>
    ''' Plain string messages carry their code only in the field name, while the array form holds
    ''' the code at index 0 and the message at index 1.
    ''' </summary>
    Public CONST_ERROR_10001 As String = "Numeric Type Expected"    '10001
    Public CONST_ERROR_10002 As String = "Invalid page number while adding a page."
    Public CONST_ERROR_10003 As String = "Invalid Form ID while adding page."
    Public CONST_ERROR_10006() As String = {"10006", "Invalid Printer"}
    ''' <summary>
    ''' Like the other Integer field below, this starts at 0 until some code assigns it.
    ''' </summary>
    Public _BLANK_TEMPLATE_INDEX As Integer

    Public _LG_BLANK_TEMPLATE_INDEX As Integer

    Public CONST_ERROR_10007() As String = {"10007", "Printer doesn't support the minumum required DPI of 300"}
    Public CONST_ERROR_10008() As String = {"10008", "Invalid paper tray specified"}
    Public CONST_ERROR_10010 As String = ""
    ''' <summary>
    ''' Ends with a label and a space so the value of the offending character can be appended.
    ''' </summary>
    Public CONST_ERROR_10011 As String = "Value contains a Non-Printable ASCII Character or Reserved Character.  ASCII value: "
    Public CONST_ERROR_10012() As String = {"10012", "Pages must be added before print filing can be invoked"}
    Public CONST_ERROR_10013() As String = {"10013", "Unable to retrieve image"}
    Public CONST_ERROR_10014() As String = {"10014", "Unable to load resources"}
    Public CONST_ERROR_10015() As String = {"10015", "Unable to load Fields Collection"}

    '20000 Errors
    Public CONST_ERROR_20001() As String = {"20001", "Can not append to an Encrypted DOL file."}
    Public CONST_ERROR_20002() As String = {"20002", "EFINs do not match for appending Files"}
    Public CONST_ERROR_20003() As String = {"20003", "EINs do not match for appending Files"}
    Public CONST_ERROR_20004() As String = {"20004", "Transmission Types do not match for appending Files"}
    Public CONST_ERROR_20005() As String = {"20005", "Record Type Indicators do not match for appending Files"}
    Public CONST_ERROR_20006() As String = {"20006", "Cannot exceed 1000 filings in a Batch"}
    Public CONST_ERROR_20007() As String = {"20007", "Maximum field length for Filing Name is 30."}
    Public CONST_ERROR_200013() As String = {"20008", "Unable to write DOL file."}
    ''' <summary>
    ''' Message prefixes ending in a colon and a space, like this one and CONST_ERROR_90501 and
    ''' CONST_ERROR_90503, are built to have a file name appended.
    ''' </summary>
    Public CONST_ERROR_20008 As String = "Can not find attachment file: "
    Public CONST_ERROR_20009() As String = {"20009", "Encryption Failed on filing"}
    Public CONST_ERROR_20010() As String = {"20010", "EncrptDOL method failed with - Description: Failed to move the DOL or Attachment Files to the TEMP folder"}
    Public CONST_ERROR_20011() As String = {"20011", "EncrptDOL method failed with - Description: DOL file to encrypt not found or is unreadable"}
    Public CONST_ERROR_20012() As String = {"20012", "EncrptDOL method failed with - Description: Encryption Error Transmission Type is not of Modem"}
    '90000 Errors
    Public CONST_ERROR_90000() As String = {"90000", "Encountered a problem while exporting Filing Data."}
    Public CONST_ERROR_90001() As String = {"90001", "Encountered a problem while exporting Schedule Data."}
    Public CONST_ERROR_90002() As String = {"90002", "Encountered a problem while exporting Attachment Data."}
    Public CONST_ERROR_90003() As String = {"90003", "Encountered a problem while creating ELF Header."}
    Public CONST_ERROR_90004() As String = {"90004", "Encountered a problem while creating ELF Summary."}
    Public CONST_ERROR_90005() As String = {"90005", "Encountered a problem while creating ELF Transaction Record."}
    Public CONST_ERROR_90006() As String = {"90006", "Encountered a problem while creating ELF Recap Record."}

    '90500 Errors
    Public CONST_ERROR_90500() As String = {"90500", "Encountered a problem while while Writing DOL File."}
    Public CONST_ERROR_90501 As String = "Error while trying to validate existence of attachment file: "
    Public CONST_ERROR_90503 As String = "Could not copy attachment file: "

    ''' <summary>
    ''' Holds Nothing until assigned, so code that reads it needs it set first.
    ''' </summary>
    Public TEMPFILELOCATION As String
End Module
