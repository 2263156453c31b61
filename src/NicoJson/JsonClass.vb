' Plain data classes whose public fields mirror the keys of JSON payloads, so the field names and
' their mixed camelCase and snake_case spellings are the data shape itself. The types nest into
' trees: jsInitialWatchData holds video, thread, commentComposite and viewer; video holds dmcInfo
' and smileInfo; dmcInfo in turn holds session_api, thread, user and encryption. The nicoru
' classes cover a request and its reply, and nicoruRequest alone uses data-contract attributes to
' control member names and order. No type has methods or shared state.
Imports System.CodeDom
Imports System.Runtime.Serialization

Namespace NicoJson
Public Class clsNicoJson

End Class

''' <summary>
''' Root of the watch data tree; every member is a nested object that may be Nothing if the payload
''' omits that key.
''' </summary>
Public Class jsInitialWatchData
    Public video As video
    Public thread As thread
    ''' <summary>
    ''' Each entry of commentComposite.threads is one object of the class named threads, so the
    ''' plural name describes a single element.
    ''' </summary>
    Public commentComposite As commentComposite
    Public viewer As viewer
End Class

Public Class video
    Public postedDateTime As String
    Public dmcInfo As dmcInfo
    Public smileInfo As smileInfo
End Class

Public Class commentComposite
    Public threads As List(Of threads)
End Class

Public Class threads
    Public id As String
    Public isThreadkeyRequired As Boolean
    Public label As String
    Public isDefaultPostTarget As Boolean
End Class

Public Class viewer
    Public id As String
    ''' <summary>
    ''' Premium flags are strings here and in user.is_premium, while nicoru.premium is an Integer,
    ''' so values must be converted between them.
    ''' </summary>
    Public isPremium As String
End Class

Public Class dmcInfo
    Public session_api As session_api
    ''' <summary>
    ''' The same thread type appears at the root and inside dmcInfo.
    ''' </summary>
    Public thread As thread
    Public user As user
    Public encryption As encryption
    Public tracking_id As String
End Class

Public Class encryption
    Public hls_encryption_v1 As hls_encryption_v1
End Class
Public Class hls_encryption_v1
    Public encrypted_key As String
    Public key_uri As String
End Class

Public Class thread
    ''' <summary>
    ''' Both serverUrl and server_url exist so one class can take either spelling of the key; only
    ''' the spelling present in the payload gets a value.
    ''' </summary>
    Public serverUrl As String
    Public server_url As String
    Public thread_id As String
    Public thread_key_required As String
End Class

Public Class user
    Public user_id As String
    Public is_premium As String
End Class

Public Class smileInfo
    Public url As String
End Class
Public Class urls
    Public url As String
End Class
Public Class session_api
    ''' <summary>
    ''' Each urls element wraps a single url string, and auth_types likewise holds objects with one
    ''' http field rather than plain strings.
    ''' </summary>
    Public urls As List(Of urls)
    Public recipe_id As String
    Public player_id As String
    Public videos As List(Of String)
    Public audios As List(Of String)
    Public movies As List(Of String)
    Public protocols As List(Of String)
    Public auth_types As List(Of auth_type)
    Public service_user_id As String
    Public token As String
    Public signature As String
    Public content_id As String
    Public heartbeat_lifetime As String
    Public content_key_timeout As String
    Public priority As String
End Class

''' <summary>
''' Close to session_api but not identical: content_ids is a list where session_api has one
''' content_id, protocols holds protocol objects instead of strings, and service_id is added.
''' </summary>
Public Class token
    Public service_id As String
    Public player_id As String
    Public recipe_id As String
    Public service_user_id As String
    Public protocols As List(Of protocol)
    Public videos As List(Of String)
    Public audios As List(Of String)
    Public movies As List(Of String)
    Public content_ids As List(Of String)
    Public heartbeat_lifetime As String
    Public content_key_timeout As String
    Public priority As String
End Class

Public Class protocol
    Public name As String
    Public auth_type As String
End Class

Public Class auth_type
    Public http As String
End Class

''' <summary>
''' Same meta and data shape as likeResponse, with data carrying both nicorukey and thanksMessage.
''' </summary>
Public Class nicoruKeyResponse
    Public meta As meta
    Public data As data
End Class
Public Class meta
    Public status As Integer
End Class
Public Class data
    Public nicorukey As String
    Public thanksMessage As String
End Class


''' <summary>
''' With DataContract set, only members marked DataMember are written; ping and nicoru carry no
''' contract, so all their public fields are serialized.
''' </summary>
<System.Runtime.Serialization.DataContract>
Public Class nicoruRequest
    ''' <summary>
    ''' Serialized names are shifted by one from the field names: ping0 is written as ping1, ping1
    ''' as ping2, ping2 as ping3, ping3 as ping4, and Order puts nicoru third.
    ''' </summary>
    <System.Runtime.Serialization.DataMember(Name:="ping1", Order:=0)>
    Public ping0 As New ping()
    <System.Runtime.Serialization.DataMember(Name:="ping2", Order:=1)>
    Public ping1 As New ping()
    <System.Runtime.Serialization.DataMember(Name:="nicoru", Order:=2)>
    Public nicoru As New nicoru()

    <System.Runtime.Serialization.DataMember(Name:="ping3", Order:=3)>
    Public ping2 As New ping()
    <System.Runtime.Serialization.DataMember(Name:="ping4", Order:=4)>
    Public ping3 As New ping()
End Class
Public Class ping
    Public content As String
End Class
Public Class nicoru
    Public thread As String
    Public user_id As String
    Public premium As Integer
    Public fork As Integer
    Public language As Integer
    Public id As String
    Public content As String
    Public postdate As String
    ''' <summary>
    ''' Same key name as data.nicorukey in nicoruKeyResponse.
    ''' </summary>
    Public nicorukey As String
End Class

Public Class nicoruResponse
    Public ping As ping
    Public nicoru_result As nicoru_result
End Class

Public Class nicoru_result
    Public status As Integer
    Public nicoru_count As Integer
    Public nicoru_date As String
End Class
Public Class nicoruComment

    Public comment As String

End Class

Public Class nicoAdComment
    Public message As String
End Class

Public Class likeResponse
    Public meta As meta
    Public data As data
End Class

End Namespace
