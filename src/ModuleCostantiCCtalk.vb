''' <summary>
''' Holds the ccTalk command header codes as named constants inside one nested class, so callers
''' write CCTALK_HEADER.NAME. Module members are in scope across the whole project, so no module
''' prefix is needed. Nothing here runs. Each value is two uppercase hexadecimal characters, and any
''' code that builds or matches frames must turn it into the single header byte itself.
''' </summary>
Module ModuleCostantiCCtalk

    ''' <summary>
    ''' Every member is a Const, so it is shared and is read through the type name without creating
    ''' an instance.
    ''' </summary>
    Public Class CCTALK_HEADER
        ''' <summary>
        ''' The value is text, not a number, so a caller must parse it as hexadecimal: "FE" gives
        ''' 254, the header byte of a simple poll.
        ''' </summary>
        Public Const SIMPLE_POLL As String = "FE"
        Public Const FACTORY_COMAND As String = "FF"
        Public Const ADDRESS_POLL As String = "FD"
        Public Const ADDRESS_CLASH As String = "FC"
        Public Const ADDRESS_CHANGE As String = "FB"
        Public Const REQ_VARIABLE_SET As String = "F7"
        Public Const REQ_MANUFACTURER_ID As String = "F6"
        Public Const REQ_EQUIPMENT_CATEGORY_ID As String = "F5"
        Public Const REQ_PRODUCT_CODE As String = "F4"
        Public Const REQ_DB_VERSION As String = "F3"
        Public Const REQ_SERIAL_NUMBER As String = "F2"
        Public Const REQ_SW_VERSION As String = "F1"

        ''' <summary>
        ''' The order from here is only roughly descending: D2 and D1 come before DA and D9, so the
        ''' list cannot be treated as a sorted table.
        ''' </summary>
        Public Const READ_INPUT_LINES As String = "ED"
        Public Const READ_DH_PUBLIC_KEY As String = "EB"
        Public Const SEND_DH_PUBLIC_KEY As String = "EA"
        Public Const LATCH_OUTPUT_LINES As String = "E9"
        Public Const PERFORM_SELF_TEST As String = "E8"
        Public Const MODIFY_INHIBIT_STATUS As String = "E7"
        Public Const REQUEST_INHIBIT_STATUS As String = "E6"
        Public Const READ_BUFFERED_CREDIT_OR_ERROR_CODES As String = "E5"
        Public Const MODIFY_MASTER_INHIBIT_STATUS As String = "E4"
        Public Const REQUEST_INSERTION_COUNTER As String = "E2"
        Public Const REQ_ACCEPT_COUNTER As String = "E1"
        Public Const MESSAGGIO_CRIPTO As String = "DC"
        Public Const MODIFY_SORTER_PATH As String = "D2"
        Public Const REQUEST_SORTER_PATH As String = "D1"
        Public Const ENTER_PIN_NUMBER As String = "DA"
        Public Const REQUEST_PAYOUT_HI_LO_STATUS As String = "D9"
        Public Const REQUEST_PRODUCT_PARAMETERS As String = "C8"
        Public Const CALCULATE_ROM_CHECKSUM As String = "C5"
        Public Const REQ_REJECT_COUNTER As String = "C2"
        Public Const REQ_FRAUD_COUNTER As String = "C1"
        Public Const REQ_BUILD_CODE As String = "C0"
        Public Const REQUEST_COIN_ID As String = "B8"
        Public Const EMERGENCY_STOP As String = "AC"
        Public Const REQUEST_HOPPER_DISPENSE_COUNT As String = "A8"
        Public Const DISPENSE_HOPPER_COIN As String = "A7"
        Public Const REQUEST_HOPPER_STATUS As String = "A6"
        Public Const ENABLE_HOPPER As String = "A4"
        Public Const TEST_HOPPER As String = "A3"
        Public Const REQUEST_CIPHER_KEY As String = "A0"

        ''' <summary>
        ''' The leading zero in values such as "04" keeps every code exactly two characters wide,
        ''' the same as the codes above.
        ''' </summary>
        Public Const DISPENSE_HOPPER_VALUE As String = "86"
        Public Const REQUEST_HOPPER_POLLING_VALUE As String = "85"
        Public Const EMERGENCY_STOP_VALUE As String = "84"
        Public Const INDEXED_HOPPER_DISPENSE_COUNT As String = "82"
        Public Const EMPTY_HOPPER As String = "19"
        Public Const REQ_COMMS_REV As String = "04" 'request communications revision
        Public Const CLEAR_COMMS_ST_VAR As String = "03" 'clear communications status variables
        Public Const REQ_COMMS_ST_VAR As String = "02" 'request communications status variables
        Public Const RESET_DEVICE As String = "01"

    End Class

End Module
