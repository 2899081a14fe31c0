Imports System.Net.Sockets
''' <summary>
''' Shared constants and state for the console link; TelnetConnection reads and writes TCPstate from
''' its timer and connect threads.
''' </summary>
Module modGlobals

    'Global Enums
    Public Enum LookTypeEnum
        LookTypeUnused = 0
        LookTypeAdditive = 1
        LookTypeInhibitive = 2
    End Enum

    'Store the current transaction state
    Friend Enum state As Byte
        Offline = 0
        Connecting = 1
        Online = 2
        InSession = 3
        NotAuthorized = 4
    End Enum


    ''' <summary>
    ''' Holds a value of the state enum above, stored as a Byte.
    ''' </summary>
    Friend TCPstate As Byte '0=offline,1=connecting,2=online,3=insession,4=NotAuthorized"

    ' Console Name
    Friend Const ConsoleName As String = "Palette"

    ' Network port
    ' The typical Horizon network security port of 443 user for ssl.
    'Please Note this must be set in the Edge and Palette XML server settings
    Friend Const HORIZON_PORT_NUMBER As String = "443"

    'Specify the horizon server URL and port.
    'Note: Palette 1.1.x (HED11) and Edge 1.2.4 (HEE12X) and before disallow SSL communication access (via https) by default.
    'If testing SSL link with Palette 1.1.x these servers must be configured to enable SSL i.e. XML Server tab in Setup.
    ' Create a global reference to the URL string

    Friend URL As String = "http://192.168.2.89:443"
    ''' <summary>
    ''' TelnetConnection.Open connects to this host on port 11123, not to URL above.
    ''' </summary>
    Friend HOSTNAME As String = "localhost"

    ' The null value representing the root handle used when browsing the horizon tree.
    Friend Const NULL_HANDLE As Integer = 0
    Friend Const HANDLE_SELECTED_CHANNELS As Integer = -2146435073

    Friend Const XMLRPC_RESULT_INDEX As Integer = -1
    Friend Const XMLRPC_PARAM_INDEX As Integer = -2

    Friend Const ITEM_NUMBER_SCALE As Integer = 1000
    Friend Const TIME_MS_SCALE As Integer = 1000

    Friend Const CHANNEL_RANGE As Integer = -2146435074
    Friend Const CHANNEL_RANGE_OFFSET As Integer = -2146435075
    Friend Const DMX_OUTPUT_RANGE As Integer = 470810622
    Friend Const CHANNEL_MASK As Integer = -2147483648
    Friend Const OUTPUT_MASK As Integer = 469762048

    Friend Const CUE_FADE_TIME As Integer = -1
    Friend Const ASSERT_CUE_LIST_TIME As Integer = -2
    Friend Const STEP_FADE_TIME As Integer = -3

    Friend Const ALL_CUE_LISTS_HANDLE As Integer = 134217728

    Friend Const ALL_LOOK_PAGES As Integer = 150994944
    Friend Const ALL_MACRO_PAGES As Integer = 285212672


    Friend Const ALL_VARIABLE_PAGES_HANDLE As Integer = 218103807


    ''' <summary>
    ''' Single-bit values (&amp;H400000 and &amp;H800000), so a key-down flag and a key-up flag
    ''' never overlap.
    ''' </summary>
    Friend Const KeyMsgHandleKeyDown As Integer = 4194304
    Friend Const KeyMsgHandleKeyUp As Integer = 8388608

    Friend Const KeyID_MacroKey01 As Integer = 336724047 ' Macro key 1.

    ' Macro Key Pages
    Friend Const SELECTED_MACRO_PAGE_HANDLE As Integer = 16785453


End Module
