Module Module2

    ''' <summary>
    ''' Declarations for felica_for_vb.dll. Every function returns a Byte, and callers compare it
    ''' only with NG, so any nonzero value counts as success.
    ''' </summary>
    Public Class FeliCaDllWrapperBasic
#Region "API Function Declare Sentence"
        ''' <summary>
        ''' A Declare with neither Ansi nor Unicode marshals Strings as ANSI. A ByRef Byte parameter
        ''' passes a single address. Where the native side reads or writes more than one byte, as
        ''' with the 15-byte outputs or the library file name, pass the first element of a Byte
        ''' array that is large enough. A ByRef Boolean marshals as a 4-byte Win32 BOOL.
        ''' </summary>
        Public Declare Function InitializeLibrary Lib "felica_for_vb.dll" Alias "initialize_library" () As Byte
        '/*****************************************************************************
        'Name:         initialize_library 
        'Parameters:
        '    No parameters
        'Returns: 
        '    [OK] - TRUE
        '    [NG] - FALSE
        'Description: 
        '   felica_for_vb.dll Load And Initialize Library.
        '   Connect Between Windows And Api Function Calling Mechanism.        
        '            
        '*****************************************************************************/
        Public Declare Function DisposeLibrary Lib "felica_for_vb.dll" Alias "dispose_library" () As Byte
        '/*****************************************************************************
        'Name:         dispose_library 
        'Parameters:
        '    No parameters
        'Returns: 
        '    [OK] - TRUE
        '    [NG] - FALSE
        'Description: 
        '   Dispose Library.
        '   Disconnect Between Windows And Api Function Calling Mechanism.
        '   UnLoad felica_for_vb.dll.
        '*****************************************************************************/
        Public Declare Function GetVersionInformation Lib "felica_for_vb.dll" Alias "get_version_information" (ByRef bytVersionInformation As Byte) As Byte
        '/*****************************************************************************
        'Name:         get_version_information 
        'Parameters:
        '    [OUT]  - bytVersionInformation    : 15byte
        'Returns: 
        '    [OK] - TRUE
        '    [NG] - FALSE
        'Description: 
        '   Get VersionInformation
        '*****************************************************************************/
        Public Declare Function GetCopyrightInformation Lib "felica_for_vb.dll" Alias "get_copyright_information" (ByRef bytCopyrightInformation As Byte) As Byte
        '/*****************************************************************************
        'Name:         get_copyright_information 
        'Parameters:
        '    [OUT]  - bytCopyrightInformation    :15byte
        'Returns: 
        '    [OK] - TRUE
        '    [NG] - FALSE
        'Description: 
        '   Get CopyrightInformation
        '*****************************************************************************/
        Public Declare Function SetReaderWriterControlLibrary Lib "felica_for_vb.dll" Alias "set_reader_writer_control_library" (ByRef strLibraryFileName As Byte) As Byte
        '/*****************************************************************************
        'Name:         set_reader_writer_control_library 
        'Parameters: 
        '   [IN/OUT] - strLibraryFileName : 1~255byte(") (reader writer library file name
        'Returns: 
        '    [OK] - TRUE
        '    [NG] - FALSE
        'Description:
        '   Set Reader Writer Control Library
        '*****************************************************************************/

        Public Declare Function OpenReaderWriter Lib "felica_for_vb.dll" Alias "open_reader_writer" (ByRef udtReaderWriterMode As StructureReaderWriterMode) As Byte
        '/*****************************************************************************
        'Name:         open_reader_writer 
        'Parameters: 
        '   [IN] - udtReaderWriterMode : Reader Writer Mode Structure
        'Returns: 
        '    [OK] - TRUE
        '    [NG] - FALSE
        'Description:
        '   Open Reader Writer
        '*****************************************************************************/

        Public Declare Function CloseReaderWriter Lib "felica_for_vb.dll" Alias "close_reader_writer" () As Byte
        '/*****************************************************************************
        '   Close Reader Writer
        'Name:         close_reader_writer
        'Parameters:
        '    No parameters
        'Returns: 
        '    [OK] - TRUE
        '    [NG] - FALSE
        'Description:
        '   Close Reader Writer
        '*****************************************************************************/

        Public Declare Function OpenReaderWriterWithoutEncryption Lib "felica_for_vb.dll" Alias "open_reader_writer_without_encryption" (ByRef udtReaderWriterModeWithoutEncryption As StructureReaderWriterModeWithoutEncryption) As Byte
        '/*****************************************************************************
        'Name:         open_reader_writer_without_encryption
        'Parameters: 
        '   [IN] - udtReaderWriterModeWithoutEncryption : Reader Writer Mode Structure
        'Returns: 
        '    [OK] - TRUE
        '    [NG] - FALSE
        'Description:
        '   Open Reader Writer Without Encryption
        '*****************************************************************************/

        Public Declare Function OpenReaderWriterAuto Lib "felica_for_vb.dll" Alias "open_reader_writer_auto" () As Byte
        '/*****************************************************************************
        'Name:         open_reader_writer_auto
        'Parameters: 
        '    No parameters
        'Returns: 
        '    [OK] - TRUE
        '    [NG] - FALSE
        'Description:
        '   Open Reader Writer by RwConfig.xml File
        '*****************************************************************************/

        Public Declare Function ReaderWriterIsAlive Lib "felica_for_vb.dll" Alias "reader_writer_is_alive" (ByRef bAliveFlag As Boolean) As Byte
        '/*****************************************************************************
        'Name:         reader_writer_is_alive
        'Parameters: 
        '   [OUT] - bAliveFlag :  Alive=TRUE/NotAlive=FALSE
        'Returns: 
        '    [OK] - TRUE
        '    [NG] - FALSE
        'Description:
        '   Reader Writer Is Alive?
        '*****************************************************************************/

        Public Declare Function ReaderWriterIsOpen Lib "felica_for_vb.dll" Alias "reader_writer_is_open" (ByRef bOpenFlag As Boolean) As Byte
        '/*****************************************************************************
        'Name:         reader_writer_is_open
        'Parameters: 
        '   [OUT] - bOpenFlag : open=TRUE/close=FALSE
        'Returns: 
        '    [OK] - TRUE
        '    [NG] - FALSE
        'Description:
        '   Reader Writer Is Open?  
        '*****************************************************************************/

        Public Declare Function GetReaderWriterMode Lib "felica_for_vb.dll" Alias "get_reader_writer_mode" (ByRef udtReaderWriterMode As StructureReaderWriterMode) As Byte
        '/*****************************************************************************
        'Name:         get_reader_writer_mode
        'Parameters: 
        '   [OUT] - udtReaderWriterMode : Reader Writer Mode
        'Returns: 
        '    [OK] - TRUE
        '    [NG] - FALSE
        'Description:
        '   Get Reader Writer Mode
        '*****************************************************************************/

        Public Declare Function PollingAndGetCardInformation Lib "felica_for_vb.dll" Alias "polling_and_get_card_information" (ByRef udtPolling As StructurePolling, ByRef bytNumberOfCards As Byte, ByRef udtCardInformation As StructureCardInformation) As Byte
        '/*****************************************************************************
        'Name:         polling_and_get_card_information
        'Parameters: 
        '   [IN]  - udtPolling                 : Polling Structrue
        '   [OUT] - bytNumberOfCards           : peek count
        '   [OUT] - udtCardInformation         : card information
        'Returns: 
        '    [OK] - TRUE
        '    [NG] - FALSE
        'Description:
        '   Polling And Get Card Identification Number And Parameter
        '*****************************************************************************/

        Public Declare Function PollingAndRequestService Lib "felica_for_vb.dll" Alias "polling_and_request_service" (ByRef polling As StructurePolling, ByRef udtInputRequestService As InputStructureRequestService, ByRef udtCardInformation As StructureCardInformation, ByRef udtOutputRequestService As OutputStructureRequestService) As Byte
        '/*****************************************************************************
        'Name:         polling_and_request_service
        'Parameters: 
        '   [IN]  - polling                       : polling
        '   [IN]  - udtInputRequestService        : Specify An Usable Service(Area)
        '   [OUT] - udtCardInformation            : CardInformation(if only one card is vitalized)
        '   [OUT] - udtOutputRequestService       : Service ID'S Key Version List
        'Returns: 
        '    [OK] - TRUE
        '    [NG] - FALSE
        'Description:
        '    polling_and_request_service
        '    If Can't acquire card_information, it is ended.
        '    get key_version 
        '*****************************************************************************/

        Public Declare Function GetLastErrorTypes Lib "felica_for_vb.dll" Alias "get_last_error_types" (ByRef lngFeliCaErrorType As Integer, ByRef lngRwErrorType As Integer) As Byte
        '/*****************************************************************************
        'Name:         get_last_error_types
        'Parameters: 
        '   [OUT] - lngFeliCaErrorType   : Occurred FeliCa Error Type
        '   [OUT] - lngRwErrorType       : Occurred ReaderWriter Error Type
        'Returns: 
        '    [OK] - TRUE
        '    [NG] - FALSE
        'Description:
        '   Get Last Error Type
        '*****************************************************************************/

        Public Declare Function WriteBlockWithoutEncryption Lib "felica_for_vb.dll" Alias "write_block_without_encryption" (ByRef udtInputWriteBlockWithoutEncryption As InputStructureWriteBlockWithoutEncryption, ByRef udtOutputWriteBlockWithoutEncryption As OutputStructureWriteBlockWithoutEncryption) As Byte
        '/*****************************************************************************
        'Name:         write_block_without_encryption
        'Parameters: 
        '   [IN]  - udtInputWriteBlockWithoutEncryption
        '   [OUT] - udtOutputWriteBlockWithoutEncryption
        'Returns: 
        '    [OK] - TRUE
        '    [NG] - FALSE
        'Description:
        '    WriteBlockWithoutEncryption
        '*****************************************************************************/

        Public Declare Function ReadBlockWithoutEncryption Lib "felica_for_vb.dll" Alias "read_block_without_encryption" (ByRef udtInputReadBlockWithoutEncryption As InputStructureReadBlockWithoutEncryption, ByRef udtOutputReadBlockWithoutEncryption As OutputStructureReadBlockWithoutEncryption) As Byte
        '/*****************************************************************************
        'Name:         read_block_without_encryption
        'Parameters: 
        '   [IN]  - udtInputReadBlockWithoutEncryption
        '   [OUT] - udtOutputReadBlockWithoutEncryption
        'Returns: 
        '    [OK] - TRUE
        '    [NG] - FALSE
        'Description:
        '    ReadBlockWithoutEncryption
        '*****************************************************************************/

        Public Declare Function PollingAndSearchServiceCode Lib "felica_for_vb.dll" Alias "polling_and_search_service_code" (ByRef udtPolling As StructurePolling, ByRef udtInputSearchServiceCode As InputStructureSearchServiceCode, ByRef udtCardInformation As StructureCardInformation, ByRef udtOutputSearchServiceCode As OutputStructureSearchServiceCode) As Byte
        '/*****************************************************************************
        'Name:         polling_and_search_service_code
        'Parameters: 
        '   [IN]  - udtPolling                     : polling
        '   [IN]  - udtInputSearchServiceCode      : InputStructureSearchServiceCode 
        '   [OUT] - udtCardInformation             : CardInformation(if only one card is vitalized)
        '   [OUT] - udtOutputSearchServiceCode     : OutputStructureSearchServiceCode
        'Returns: 
        '    [OK] - TRUE
        '    [NG] - FALSE
        'Description:
        '   PollingAndSearchServiceCode 
        '*****************************************************************************/

        Public Declare Function PollingAndRequestSystemCode Lib "felica_for_vb.dll" Alias "polling_and_request_system_code" (ByRef udtPolling As StructurePolling, ByRef udtInputRequestSystemCode As InputStructureRequestSystemCode, ByRef udtCardInformation As StructureCardInformation, ByRef udtOutputRequestSystemCode As OutputStructureRequestSystemCode) As Byte
        '/*****************************************************************************
        'Name:         polling_and_request_system_code
        'Parameters: 
        '   [IN]  - udtPolling
        '   [IN]  - udtInputRequestSystemCode
        '   [OUT] - udtCardInformation
        '   [OUT] - udtOutputRequestSystemCode
        'Returns: 
        '    [OK] - TRUE
        '    [NG] - FALSE
        'Description:
        '    PollingAndRequestSystemCode
        '*****************************************************************************/

        Public Declare Function Dumb Lib "felica_for_vb.dll" Alias "dumb" (ByRef udtInputDumb As InputStructureDumb, ByRef udtOutputDumb As OutputStructureDumb) As Byte
        '/*****************************************************************************
        'Name:         dumb
        'Parameters: 
        '   [IN]  - udtInputDumb
        '   [OUT] - udtOutputDumb
        'Returns: 
        '    [OK] - TRUE
        '    [NG] - FALSE
        'Description:
        '   Dumb
        '*****************************************************************************/

        Public Declare Function RWPush Lib "felica_for_vb.dll" Alias "rw_push" (ByRef bytIdt As Byte, ByVal bytSendDataLength As Byte, ByRef bytSendData As Byte) As Byte

        ''' <summary>
        ''' As with RWPush above, bytIdt gets the first element of the 8-byte IDm array, so the
        ''' native side receives its address. RWPush takes its length as a Byte, which limits one
        ''' push to 255 bytes. Here the flag and status are single bytes passed by address, and Main
        ''' sends flag 0.
        ''' </summary>
        Public Declare Function RWActivate2 Lib "felica_for_vb.dll" Alias "rw_activate_2" (ByRef bytIdt As Byte, ByRef bytActionFlag As Byte, ByRef bytStatus As Byte) As Byte

#End Region
    End Class

#Region "Const"
    ''' <summary>
    ''' The failure value for every wrapper result, and also the default length in PrintVector.
    ''' </summary>
    Public Const NG As Byte = 0
#End Region 'Const END

#Region "Structures"

    ''' <summary>
    ''' These structures use the default sequential layout, so field order is the native order and
    ''' Integer fields align to 4 bytes. Here the marshaled offsets are 0, 2, 4 and 8, and the size
    ''' rounds up to 12.
    ''' </summary>
    Public Structure InputStructureDumb
        'input <Dumb Command Packet Data>
        'Commandは非常に汎用のため、入力データは外部から与える必要がある
        '<CommandPacketData>セットする場合はこちらの入力構造に設定する。
        Dim intTimeOut As Short
        Dim intRetryCount As Short
        Dim lngCardCommandPacketData As Integer
        Dim bytCardCommandPacketLength As Byte
    End Structure

    ''' <summary>
    ''' Each Byte followed by an Integer is padded to 4 bytes, giving offsets 0, 4, 8, 12, 16, 20
    ''' and 24 and a size of 28.
    ''' </summary>
    Public Structure InputStructureMutualAuthentication
        'Card <Service ID'S Key Version List>
        Dim lngCardIdm As Integer
        Dim bytNumberOfAreas As Byte
        Dim lngAreaCodeList As Integer
        Dim bytNumberOfServices As Byte
        Dim lngServiceCodeList As Integer

        Dim lngGroupServiceKey As Integer
        Dim lngUserServiceKey As Integer
    End Structure

    ''' <summary>
    ''' Byte at 0 and Integer at 4, for a size of 8.
    ''' </summary>
    Public Structure InputStructureReadBlock
        Dim bytNumberOfBlocks As Byte
        Dim lngBlockList As Integer
    End Structure

    ''' <summary>
    ''' Offsets 0, 4, 8, 12 and 16, for a size of 20.
    ''' </summary>
    Public Structure InputStructureReadBlockWithoutEncryption
        Dim lngCardIdm As Integer
        Dim bytNumberOfServices As Byte
        Dim lngServiceCodeList As Integer
        Dim bytNumberOfBlocks As Byte
        Dim lngBlockList As Integer
    End Structure

    ''' <summary>
    ''' Offsets 0, 4 and 8, for a size of 12.
    ''' </summary>
    Public Structure InputStructureRequestService
        'Card <Service ID'S Key Version List>
        Dim lngCardIdm As Integer
        Dim bytNumberOfServices As Byte
        Dim lngServiceCodeList As Integer
    End Structure

    ''' <summary>
    ''' A single Integer, so the size is 4.
    ''' </summary>
    Public Structure InputStructureRequestSystemCode
        'Card < SystemCodeList>
        Dim lngCardIdm As Integer
    End Structure


    ''' <summary>
    ''' The Short at offset 8 ends the data at 10, and the size rounds up to 12.
    ''' </summary>
    Public Structure InputStructureSearchServiceCode
        Dim lngBufferSizeOfAreaCodes As Integer
        Dim lngBufferSizeOfServiceCodes As Integer
        Dim intOffsetOfAreaServiceIndex As Short
    End Structure

    ''' <summary>
    ''' Offsets 0, 4 and 8, for a size of 12.
    ''' </summary>
    Public Structure InputStructureWriteBlock
        Dim bytNumberOfBlocks As Byte
        Dim lngBlockList As Integer
        Dim lngBlockData As Integer
    End Structure

    ''' <summary>
    ''' Offsets 0, 4, 8, 12, 16 and 20, for a size of 24.
    ''' </summary>
    Public Structure InputStructureWriteBlockWithoutEncryption
        Dim lngCardIdm As Integer
        Dim bytNumberOfServices As Byte
        Dim lngServiceCodeList As Integer
        Dim bytNumberOfBlocks As Byte
        Dim lngBlockList As Integer
        Dim lngBlockData As Integer
    End Structure

    ''' <summary>
    ''' Two Integers, so the size is 8.
    ''' </summary>
    Public Structure OutputStructureDumb
        Dim lngCardResponsePacketData As Integer
        Dim lngCardResponsePacketLength As Integer
    End Structure

    ''' <summary>
    ''' Four Integers, so the size is 16.
    ''' </summary>
    Public Structure OutputStructureMutualAuthentication
        Dim lngResultCode As Integer
        Dim lngIdi As Integer
        Dim lngPmi As Integer
        Dim lngIdt As Integer
    End Structure

    ''' <summary>
    ''' Four Integers, so the size is 16. OutputStructureReadBlockWithoutEncryption has the same
    ''' layout.
    ''' </summary>
    Public Structure OutputStructureReadBlock

        Dim lngStatusFlag1 As Integer
        Dim lngStatusFlag2 As Integer
        Dim lngResultNumberOfBlocks As Integer
        Dim lngBlockData As Integer
    End Structure

    Public Structure OutputStructureReadBlockWithoutEncryption
        Dim lngStatusFlag1 As Integer
        Dim lngStatusFlag2 As Integer
        Dim lngResultNumberOfBlocks As Integer
        Dim lngBlockData As Integer
    End Structure

    ''' <summary>
    ''' Two Integers, so the size is 8.
    ''' </summary>
    Public Structure OutputStructureRequestService
        'ServiceList(If you want to treat blockNo
        'Key Version
        Dim lngResultNumberOfServices As Integer
        Dim lngServiceKeyVersionList As Integer
    End Structure


    ''' <summary>
    ''' The Byte is padded so the Integer starts at 4, for a size of 8.
    ''' </summary>
    Public Structure OutputStructureRequestSystemCode
        'SystemCodeList
        Dim bytNumberOfSystemCodes As Byte
        Dim lngSystemCodeList As Integer
    End Structure


    ''' <summary>
    ''' Five Integers, so the size is 20.
    ''' </summary>
    Public Structure OutputStructureSearchServiceCode
        Dim lngNumberOfServiceCodes As Integer
        Dim lngServiceCodeList As Integer
        Dim lngNumberOfAreaCodes As Integer
        Dim lngAreaCodeList As Integer
        Dim lngEndServiceCodeList As Integer
    End Structure

    ''' <summary>
    ''' Two Integers, so the size is 8. OutputStructureWriteBlockWithoutEncryption has the same
    ''' layout.
    ''' </summary>
    Public Structure OutputStructureWriteBlock
        Dim lngStatusFlag1 As Integer
        Dim lngStatusFlag2 As Integer
    End Structure

    Public Structure OutputStructureWriteBlockWithoutEncryption
        Dim lngStatusFlag1 As Integer
        Dim lngStatusFlag2 As Integer
    End Structure

    ''' <summary>
    ''' Two Integers, so the size is 8.
    ''' </summary>
    Public Structure StructureAccessKey

        Dim lngGroupServiceKey As Integer
        Dim lngUserServiceKey As Integer
    End Structure

    ''' <summary>
    ''' Offsets 0, 4, 8, 12, 16, 20 and 24, for a size of 28.
    ''' </summary>
    Public Structure StructureAppendKeyList
        Dim bytAppendFlag As Byte
        Dim lngGroupServiceKey As Integer
        Dim lngUserServiceKey As Integer

        Dim bytNumberOfAreaKeys As Byte
        Dim lngAreaKeyList As Integer
        Dim bytNumberOfServiceKeys As Byte
        Dim lngServiceKeyList As Integer
    End Structure

    ''' <summary>
    ''' Same layout as StructureAppendKeyList with only the field names changed, so the size is 28.
    ''' </summary>
    Public Structure StructureAppendKeyList2
        Dim bytAppendFlag As Byte
        Dim lngGroupServiceKey As Integer
        Dim lngUserServiceKey As Integer

        Dim bytNumberOfAreaKeys As Byte
        Dim lngAreaKeyList2 As Integer
        Dim bytNumberOfServiceKeys As Byte
        Dim lngServiceKeyList2 As Integer
    End Structure
    '　Card Information Data Define
    Public Structure StructureCardInformation
        ''' <summary>
        ''' Main fills both fields with addresses of pinned 8-byte arrays, and the polling call
        ''' writes the IDm and PMm through them. The size is 8.
        ''' </summary>
        Dim lngCardIdm As Integer
        Dim lngCardPmm As Integer
    End Structure

    '　ExchangeKey parameters Define
    Public Structure StructureKeyExchangeInformation

        ''' <summary>
        ''' Two Integers, so the size is 8.
        ''' </summary>
        Dim lngKeyExchangeInformation1 As Integer
        Dim lngKeyExchangeInformation2 As Integer
    End Structure

    ''' <summary>
    ''' Three Integers, so the size is 12.
    ''' </summary>
    Public Structure StructureKeyExchangeInformationForType2
        Dim lngResultCode As Integer
        Dim lngKeyExchangeInformation1 As Integer
        Dim lngKeyExchangeInformation2 As Integer
    End Structure

    '　Key Information Define
    Public Structure StructureKeyInformation

        ''' <summary>
        ''' Four Integers, so the size is 16.
        ''' </summary>
        Dim lngOldKey As Integer
        Dim lngNewKey As Integer
        Dim lngNewKeyVersion As Integer
        Dim lngParentKey As Integer
    End Structure

    ''' <summary>
    ''' A Byte at 0, then six Integers from 4 to 24, for a size of 28.
    ''' </summary>
    Public Structure StructureKeyInformationForType2
        Dim bytPackageKind As Byte
        Dim lngOldKey As Integer
        Dim lngNewKey As Integer
        Dim lngNewKeyVersion As Integer
        Dim lngParentKey As Integer
        Dim lngIntervalKeyExchangeInformation1 As Integer
        Dim lngIntervalKeyExchangeInformation2 As Integer
    End Structure


    ''' <summary>
    ''' Offsets 0, 4, 8, 12, 16 and 20, for a size of 24.
    ''' </summary>
    Public Structure StructureKeyList
        Dim lngSystemKey As Integer
        Dim lngArea0000Key As Integer

        Dim bytNumberOfAreaKeys As Byte
        Dim lngAreaKeyList As Integer
        Dim bytNumberOfServiceKeys As Byte
        Dim lngServiceKeyList As Integer
    End Structure

    '  //Polling Structure
    Public Structure StructurePolling
        ''' <summary>
        ''' lngSystemCode holds the address of a 2-byte buffer, which Main fills with &amp;HFF,
        ''' &amp;HFF. The time slot Byte sits at offset 4 and Main sets it to 0. The size is 8.
        ''' </summary>
        Dim lngSystemCode As Integer
        Dim bytTimeSlot As Byte
    End Structure

    '  //Add Reader Write Mode In case of USB-Serial : 2000/02/02
    Public Structure StructureReaderWriterMode
        ''' <summary>
        ''' The String field marshals as a pointer to an ANSI string, so the size depends on pointer
        ''' width. In a 32-bit process the offsets are 0, 4, 8, 12 and 16, for a size of 20.
        ''' </summary>
        Dim strPortName As String
        Dim lngBardRate As Integer
        Dim bytEncryptionMode As Byte
        Dim lngKar As Integer
        Dim lngKbr As Integer
    End Structure

    ''' <summary>
    ''' A string pointer plus an Integer, which is 8 bytes in a 32-bit process.
    ''' </summary>
    Public Structure StructureReaderWriterModeWithoutEncryption
        Dim strPortName As String
        Dim lngBardRate As Integer
    End Structure

    ''' <summary>
    ''' Two Integers, so the size is 8.
    ''' </summary>
    Public Structure StructureResultAccessKey
        Dim lngResultGroupServiceKey As Integer
        Dim lngResultUserServiceKey As Integer
    End Structure
#End Region 'Structures
End Module
