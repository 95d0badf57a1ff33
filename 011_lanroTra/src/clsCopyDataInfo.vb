' Defines shared data types with no behavior: two byte-sized code enumerations, a list of user
' action kinds, and two serializable structures that carry those codes, so changing an enum's type
' or values changes what the structures hold.
Imports System.Math
Imports System.Windows.Forms
Imports System.Xml.Serialization
Imports System.Data.SQLite
Imports System.Web.HttpUtility
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports Microsoft.Win32
Public Class clsCopyDataInfo
    ''' <summary>
    ''' Backed by Byte, so every member must fit in 0 to 255; values run consecutively from &amp;H0
    ''' to &amp;HD.
    ''' </summary>
    Public Enum enumKeyId As Byte
        EMPTY = &H0
        LVC = &H1
        HYBRID = &H2
        NEI = &H3
        DNBA = &H4
        CMS = &H5
        MULTIVIEWERNET = &H6
        ATMVIEWNET = &H7
        TXPROXY = &H8
        TXIVS = &H9
        NEICMS = &HA
        TXPARK = &HB
        TXAPS = &HC
        TXAPSCLIENT = &HD
    End Enum
    Public Enum enumKeyLogo As Byte
        NoLogo = &H0
        txPER = &H1
        TWPARK = &H2
        ''' <summary>
        ''' VC jumps to &amp;HF0 (240), so logo values are not contiguous.
        ''' </summary>
        VC = &HF0
    End Enum
    ''' <summary>
    ''' Only NULL is set explicitly; each later member is the previous value plus one, so
    ''' ImportAtmXls is 1 and VsdrPwdError is 30, and inserting a member shifts every later value.
    ''' </summary>
    Public Enum enumUserActionType
        NULL = 0
        ImportAtmXls
        ExportAtmXls
        EditAtmXls
        AtmViewStart
        AtmViewStop
        AtmViewRecInfoOpen
        AtmViewRecInfoClose
        AtmViewSysInfoOpen
        AtmViewSysInfoClose
        AtmViewAviScheduleOpen
        AtmViewAviScheduleClose
        AtmViewShowAlarmOpen
        AtmViewShowAlarmClose
        AtmViewLogin
        AtmViewLogout
        AtmViewUserInfoOpen
        AtmViewUserInfoClose
        AtmViewSysTimeOpen
        AtmViewSysTimeClose
        VsdrNetOpen
        VsdrNetClose
        VsdrNetLiveOpen
        VsdrNetLiveClose
        VsdrNetPlaybackOpen
        VsdrNetPlaybackClose
        VsdrNetLogOpen
        VsdrNetLogClose
        VsdrNetSetupOpen
        VsdrNetSetupClose
        VsdrPwdError
    End Enum
    ''' <summary>
    ''' As a value type, assigning an instance copies all its fields.
    ''' </summary>
    <Serializable()> Public Structure stUpdateInfo
        Public KeySN As UInt32
        Public KeyCamMAX As UInt16
        Public KeyNvrMAX As UInt16
        Public KeyNvdMAX As UInt16
        Public KeyLogo As enumKeyLogo
        Public KeyRtspMAX As UInt16
    End Structure
    ''' <summary>
    ''' In a new instance the String fields are Nothing and LogTime is Date.MinValue until set.
    ''' </summary>
    <Serializable()> Public Structure stUserActionInfo
        Public Uid As String
        Public LogTime As Date
        Public LogType As enumUserActionType
        Public AtmId As String
        Public AtmName As String
        Public ChNo As Integer
    End Structure
End Class
