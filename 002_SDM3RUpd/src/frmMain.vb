Public Class frmMain
    Private Const P_NO As String = "06085"

    ''' <summary>
    ''' GetCommPort looks for this text inside the upper-cased Dependent path of each
    ''' Win32_USBControllerDevice. Everything from the match onward, minus the last character,
    ''' becomes the FTDIBUS registry key name.
    ''' </summary>
    Private Const VIDPID_FTDI As String = "\VID_0403+PID_6001+"
    Private Const VIDPID_3R As String = "\VID_0403+PID_6001+"

    Private Const COMMON_FILE_NAME As String = "SDM3R_Upd"
    ''' <summary>
    ''' The ini file is looked up in m_ApplicationStartupPath. The log files, and the sum.txt
    ''' written by CheckSum.exe, go to the same folder.
    ''' </summary>
    Private FILE_NAME_INIFILE As String = COMMON_FILE_NAME & ".ini"

    Private FILE_PATH_INIFILE As String

    Private INIFILE_SECTION_TARGET_ROM_VER As String = "TARGET_ROM_VER"
    ''' <summary>
    ''' The section name is the same model string that FTDIisSDM expects in a device's RC,R reply.
    ''' Renaming one changes the other.
    ''' </summary>
    Private INIFILE_SECTION_SDM_3R As String = RB_DISP_SDM_3R
    Private INIFILE_KEY_ROM_FILE As String = "ROM_FILE"
    Private INIFILE_KEY_SDM_3R_START_ADDR As String = "SDM-3R_START_ADDR"
    Private INIFILE_KEY_SDM_3R_END_ADDR As String = "SDM-3R_END_ADDR"
    ''' <summary>
    ''' All three address/size keys are read as hexadecimal text by LoadIniFile.
    ''' </summary>
    Private INIFILE_KEY_MAX_DATA_SIZE As String = "MAX_DATA_SIZE"

    Private Structure stSdm3rInfo
        Public MotFilePath As String
        Public Sdm3rStartAddr As UInteger
        Public Sdm3rEndAddr As UInteger
        Public MaxDataSize As UInteger
        Public Sub SetDetectorInfo(ByVal path As String, ByVal startAddr As UInteger, ByVal endAddr As UInteger, ByVal maxSize As UInteger)
            Me.MotFilePath = path
            Me.Sdm3rStartAddr = startAddr
            Me.Sdm3rEndAddr = endAddr
            Me.MaxDataSize = maxSize
        End Sub
    End Structure

    Private Structure stIniFileInfo
        Public Sdm3r As stSdm3rInfo
    End Structure

    ''' <summary>
    ''' Seconds between port scans in ComCheck. The first scan waits this value plus 2 seconds,
    ''' which makes 3 seconds.
    ''' </summary>
    Private Const COMM_CHECK_INTERVAL As Integer = 1
    Private m_ApplicationStartupPath As String
    ''' <summary>
    ''' When False, GetCommPort opens no new port to probe it, but it still removes ports that have
    ''' gone. It is cleared once a selected device has answered all four queries, and set again on
    ''' deselection, on auto-detect, and after a completed transfer.
    ''' </summary>
    Private m_EnableComCheck As Boolean
    Private m_COMCheckThread As System.Threading.Thread
    Private m_AppLog As General.AppLog
    Private m_Abort As Boolean
    ''' <summary>
    ''' True after a "Comm fail" message has shown the red "Communication failure." line. Further
    ''' comm failures then stay in the log file until some other message clears the flag.
    ''' </summary>
    Private m_CommFlag As Boolean
    ''' <summary>
    ''' Filled once at load from the ini. ChkMotFile may later replace the file path.
    ''' </summary>
    Private IniFileInfo As stIniFileInfo
    ''' <summary>
    ''' Holds the parsed image between LoadMotFile and CommSdm3R. CommSdm3R reads it sequentially, a
    ''' page at a time, and rewinds it for a block retry.
    ''' </summary>
    Private MotFileLib As New Mot2Bin.MotFile

    Private Const FLASH_SIZE_PAGE As Integer = 256
    Private Const FLASH_SIZE_BLOCK_32KB As UInt32 = 32768
    Private Const FLASH_SIZE_BLOCK_8KB As UInt32 = 8192

    Private Const FLASH_USER_AREA_START_ADDR As UInt32 = &HFFC00000UI
    Private Const FLASH_USER_AREA_END_ADDR As UInt32 = &HFFFFFFFFUI

    ''' <summary>
    ''' Page numbers sent to the device count 256-byte pages from this address. FLASH_ADDR2,
    ''' 0x200000 bytes higher, is therefore page 0x2000.
    ''' </summary>
    Private Const FLASH_ADDR1 As UInt32 = &HFFC00000UI              'Addr by J1
    Private Const ROM_SIZE As UInt32 = &H200000UI                   'ROM size by J1

    Private Const FLASH_ADDR2 As UInt32 = &HFFE00000UI              'Addr by J2

    Private Const FLASH_SEL_APP_KEY_ADDR As UInt32 = &HFFFF0000UI   'XL,W
    Private Const FLASH_SEL_APP_KEY_PAGE_NO As UInt32 = &H3F00      'SELECT_APP_KEY_PAGE

    Private Const ROM_MAX_SIZE_DETECTOR_MAIN As UInt32 = &H80000UI  'without AppKey
    Private Const ROM_MAX_SIZE_DETECTOR_SUB As UInt32 = &H2000UI    'without AppKey
    Private Const ROM_MAX_SIZE_SDM_3R As UInt32 = &H100000UI        'without AppKey

    Private Const FLASH_PAGE_NO_START_DETECTOR_MAIN_1 As UShort = &H0          'pageNo 0
    Private Const FLASH_PAGE_NO_START_DETECTOR_SUB_1 As UShort = &H800         'pageNo from last of DETECTOR_MAIN_1
    Private Const FLASH_PAGE_NO_START_DETECTOR_MAIN_2 As UShort = &H2000       'pageNo 512KB
    Private Const FLASH_PAGE_NO_START_DETECTOR_SUB_2 As UShort = &H2800        'pageNo from last of DETECTOR_MAIN_2

    ''' <summary>
    ''' CommSdm3R refuses any device whose VP,R reply, read as a decimal number, is below this
    ''' value. ChkIniFileData also requires it to be nonzero.
    ''' </summary>
    Private TARGET_ROM_VER As UInt32 = &H16C8   '5832

    Private CHK_FLASH_BLANK_SIDE_PAGE_NO As UShort = &H3D80

    Private Const RB_DISP_DETECTOR_MAIN As String = "Detector_Main"
    Private Const RB_DISP_DETECTOR_SUB As String = "Detector_Sub"
    Private Const RB_DISP_SDM_3R As String = "SDM-3R"

    Private Enum eTargetDataType As Byte
        TARGET_DATA_NON = 0
        TARGET_DATA_DETECTOR_MAIN = 1
        TARGET_DATA_DETECTOR_SUB = 2
        TARGET_DATA_SDM_3R = 3
    End Enum

    Private TargetDataType As eTargetDataType

    Private Enum eFW_Update_ErrorType As Byte
        FW_UPDATE_ERR_NON = 0
        FW_UPDATE_ERR_ENABLE_RECOVERY
        FW_UPDATE_ERR_DISENABLE_RECOVERY
    End Enum
    Private FW_Update_ErrorType As eFW_Update_ErrorType

    Private Enum eFW_Update_StatusType As Byte
        FW_UPDATE_STATUS_INIT = 0
        FW_UPDATE_STATUS_IDLE
        FW_UPDATE_STATUS_TRANSMITTING_PC_TO_SDM3R
        FW_UPDATE_STATUS_TRANSMITTING_SDM3R_TO_DETECTOR
    End Enum
    Private FW_Update_StatusType As eFW_Update_StatusType

    ''' <summary>
    ''' The block addresses run downward as the index rises. Blocks 0 to 7 sit 0x2000 (8KB) apart,
    ''' and from block 8 on they sit 0x8000 (32KB) apart, down to block 133 at FLASH_ADDR1.
    ''' </summary>
    Private BLK_NO_000_ADDR As UInt32 = &HFFFFE000UI
    Private BLK_NO_001_ADDR As UInt32 = &HFFFFC000UI
    Private BLK_NO_002_ADDR As UInt32 = &HFFFFA000UI
    Private BLK_NO_003_ADDR As UInt32 = &HFFFF8000UI
    Private BLK_NO_004_ADDR As UInt32 = &HFFFF6000UI
    Private BLK_NO_005_ADDR As UInt32 = &HFFFF4000UI
    Private BLK_NO_006_ADDR As UInt32 = &HFFFF2000UI
    Private BLK_NO_007_ADDR As UInt32 = FLASH_SEL_APP_KEY_ADDR
    Private BLK_NO_008_ADDR As UInt32 = &HFFFE8000UI
    Private BLK_NO_009_ADDR As UInt32 = &HFFFE0000UI
    Private BLK_NO_010_ADDR As UInt32 = &HFFFD8000UI
    Private BLK_NO_011_ADDR As UInt32 = &HFFFD0000UI
    Private BLK_NO_012_ADDR As UInt32 = &HFFFC8000UI
    Private BLK_NO_013_ADDR As UInt32 = &HFFFC0000UI
    Private BLK_NO_014_ADDR As UInt32 = &HFFFB8000UI
    Private BLK_NO_015_ADDR As UInt32 = &HFFFB0000UI
    Private BLK_NO_016_ADDR As UInt32 = &HFFFA8000UI
    Private BLK_NO_017_ADDR As UInt32 = &HFFFA0000UI
    Private BLK_NO_018_ADDR As UInt32 = &HFFF98000UI
    Private BLK_NO_019_ADDR As UInt32 = &HFFF90000UI
    Private BLK_NO_020_ADDR As UInt32 = &HFFF88000UI
    Private BLK_NO_021_ADDR As UInt32 = &HFFF80000UI
    Private BLK_NO_022_ADDR As UInt32 = &HFFF78000UI
    Private BLK_NO_023_ADDR As UInt32 = &HFFF70000UI
    Private BLK_NO_024_ADDR As UInt32 = &HFFF68000UI
    Private BLK_NO_025_ADDR As UInt32 = &HFFF60000UI
    Private BLK_NO_026_ADDR As UInt32 = &HFFF58000UI
    Private BLK_NO_027_ADDR As UInt32 = &HFFF50000UI
    Private BLK_NO_028_ADDR As UInt32 = &HFFF48000UI
    Private BLK_NO_029_ADDR As UInt32 = &HFFF40000UI
    Private BLK_NO_030_ADDR As UInt32 = &HFFF38000UI
    Private BLK_NO_031_ADDR As UInt32 = &HFFF30000UI
    Private BLK_NO_032_ADDR As UInt32 = &HFFF28000UI
    Private BLK_NO_033_ADDR As UInt32 = &HFFF20000UI
    Private BLK_NO_034_ADDR As UInt32 = &HFFF18000UI
    Private BLK_NO_035_ADDR As UInt32 = &HFFF10000UI
    Private BLK_NO_036_ADDR As UInt32 = &HFFF08000UI
    Private BLK_NO_037_ADDR As UInt32 = &HFFF00000UI
    Private BLK_NO_038_ADDR As UInt32 = &HFFEF8000UI
    Private BLK_NO_039_ADDR As UInt32 = &HFFEF0000UI
    Private BLK_NO_040_ADDR As UInt32 = &HFFEE8000UI
    Private BLK_NO_041_ADDR As UInt32 = &HFFEE0000UI
    Private BLK_NO_042_ADDR As UInt32 = &HFFED8000UI
    Private BLK_NO_043_ADDR As UInt32 = &HFFED0000UI
    Private BLK_NO_044_ADDR As UInt32 = &HFFEC8000UI
    Private BLK_NO_045_ADDR As UInt32 = &HFFEC0000UI
    Private BLK_NO_046_ADDR As UInt32 = &HFFEB8000UI
    Private BLK_NO_047_ADDR As UInt32 = &HFFEB0000UI
    Private BLK_NO_048_ADDR As UInt32 = &HFFEA8000UI
    Private BLK_NO_049_ADDR As UInt32 = &HFFEA0000UI
    Private BLK_NO_050_ADDR As UInt32 = &HFFE98000UI
    Private BLK_NO_051_ADDR As UInt32 = &HFFE90000UI
    Private BLK_NO_052_ADDR As UInt32 = &HFFE88000UI
    Private BLK_NO_053_ADDR As UInt32 = &HFFE80000UI
    Private BLK_NO_054_ADDR As UInt32 = &HFFE78000UI
    Private BLK_NO_055_ADDR As UInt32 = &HFFE70000UI
    Private BLK_NO_056_ADDR As UInt32 = &HFFE68000UI
    Private BLK_NO_057_ADDR As UInt32 = &HFFE60000UI
    Private BLK_NO_058_ADDR As UInt32 = &HFFE58000UI
    Private BLK_NO_059_ADDR As UInt32 = &HFFE50000UI
    Private BLK_NO_060_ADDR As UInt32 = &HFFE48000UI
    Private BLK_NO_061_ADDR As UInt32 = &HFFE40000UI
    Private BLK_NO_062_ADDR As UInt32 = &HFFE38000UI
    Private BLK_NO_063_ADDR As UInt32 = &HFFE30000UI
    Private BLK_NO_064_ADDR As UInt32 = &HFFE28000UI
    Private BLK_NO_065_ADDR As UInt32 = &HFFE20000UI
    Private BLK_NO_066_ADDR As UInt32 = &HFFE18000UI
    Private BLK_NO_067_ADDR As UInt32 = &HFFE10000UI
    Private BLK_NO_068_ADDR As UInt32 = &HFFE08000UI
    Private BLK_NO_069_ADDR As UInt32 = FLASH_ADDR2
    Private BLK_NO_070_ADDR As UInt32 = &HFFDF8000UI
    Private BLK_NO_071_ADDR As UInt32 = &HFFDF0000UI
    Private BLK_NO_072_ADDR As UInt32 = &HFFDE8000UI
    Private BLK_NO_073_ADDR As UInt32 = &HFFDE0000UI
    Private BLK_NO_074_ADDR As UInt32 = &HFFDD8000UI
    Private BLK_NO_075_ADDR As UInt32 = &HFFDD0000UI
    Private BLK_NO_076_ADDR As UInt32 = &HFFDC8000UI
    Private BLK_NO_077_ADDR As UInt32 = &HFFDC0000UI
    Private BLK_NO_078_ADDR As UInt32 = &HFFDB8000UI
    Private BLK_NO_079_ADDR As UInt32 = &HFFDB0000UI
    Private BLK_NO_080_ADDR As UInt32 = &HFFDA8000UI
    Private BLK_NO_081_ADDR As UInt32 = &HFFDA0000UI
    Private BLK_NO_082_ADDR As UInt32 = &HFFD98000UI
    Private BLK_NO_083_ADDR As UInt32 = &HFFD90000UI
    Private BLK_NO_084_ADDR As UInt32 = &HFFD88000UI
    Private BLK_NO_085_ADDR As UInt32 = &HFFD80000UI
    Private BLK_NO_086_ADDR As UInt32 = &HFFD78000UI
    Private BLK_NO_087_ADDR As UInt32 = &HFFD70000UI
    Private BLK_NO_088_ADDR As UInt32 = &HFFD68000UI
    Private BLK_NO_089_ADDR As UInt32 = &HFFD60000UI
    Private BLK_NO_090_ADDR As UInt32 = &HFFD58000UI
    Private BLK_NO_091_ADDR As UInt32 = &HFFD50000UI
    Private BLK_NO_092_ADDR As UInt32 = &HFFD48000UI
    Private BLK_NO_093_ADDR As UInt32 = &HFFD40000UI
    Private BLK_NO_094_ADDR As UInt32 = &HFFD38000UI
    Private BLK_NO_095_ADDR As UInt32 = &HFFD30000UI
    Private BLK_NO_096_ADDR As UInt32 = &HFFD28000UI
    Private BLK_NO_097_ADDR As UInt32 = &HFFD20000UI
    Private BLK_NO_098_ADDR As UInt32 = &HFFD18000UI
    Private BLK_NO_099_ADDR As UInt32 = &HFFD10000UI
    Private BLK_NO_100_ADDR As UInt32 = &HFFD08000UI
    Private BLK_NO_101_ADDR As UInt32 = &HFFD00000UI
    Private BLK_NO_102_ADDR As UInt32 = &HFFCF8000UI
    Private BLK_NO_103_ADDR As UInt32 = &HFFCF0000UI
    Private BLK_NO_104_ADDR As UInt32 = &HFFCE8000UI
    Private BLK_NO_105_ADDR As UInt32 = &HFFCE0000UI
    Private BLK_NO_106_ADDR As UInt32 = &HFFCD8000UI
    Private BLK_NO_107_ADDR As UInt32 = &HFFCD0000UI
    Private BLK_NO_108_ADDR As UInt32 = &HFFCC8000UI
    Private BLK_NO_109_ADDR As UInt32 = &HFFCC0000UI
    Private BLK_NO_110_ADDR As UInt32 = &HFFCB8000UI
    Private BLK_NO_111_ADDR As UInt32 = &HFFCB0000UI
    Private BLK_NO_112_ADDR As UInt32 = &HFFCA8000UI
    Private BLK_NO_113_ADDR As UInt32 = &HFFCA0000UI
    Private BLK_NO_114_ADDR As UInt32 = &HFFC98000UI
    Private BLK_NO_115_ADDR As UInt32 = &HFFC90000UI
    Private BLK_NO_116_ADDR As UInt32 = &HFFC88000UI
    Private BLK_NO_117_ADDR As UInt32 = &HFFC80000UI
    Private BLK_NO_118_ADDR As UInt32 = &HFFC78000UI
    Private BLK_NO_119_ADDR As UInt32 = &HFFC70000UI
    Private BLK_NO_120_ADDR As UInt32 = &HFFC68000UI
    Private BLK_NO_121_ADDR As UInt32 = &HFFC60000UI
    Private BLK_NO_122_ADDR As UInt32 = &HFFC58000UI
    Private BLK_NO_123_ADDR As UInt32 = &HFFC50000UI
    Private BLK_NO_124_ADDR As UInt32 = &HFFC48000UI
    Private BLK_NO_125_ADDR As UInt32 = &HFFC40000UI
    Private BLK_NO_126_ADDR As UInt32 = &HFFC38000UI
    Private BLK_NO_127_ADDR As UInt32 = &HFFC30000UI
    Private BLK_NO_128_ADDR As UInt32 = &HFFC28000UI
    Private BLK_NO_129_ADDR As UInt32 = &HFFC20000UI
    Private BLK_NO_130_ADDR As UInt32 = &HFFC18000UI
    Private BLK_NO_131_ADDR As UInt32 = &HFFC10000UI
    Private BLK_NO_132_ADDR As UInt32 = &HFFC08000UI
    Private BLK_NO_133_ADDR As UInt32 = FLASH_ADDR1

    ''' <summary>
    ''' The index is the block number, so cnvBlkStartAddrToNo can scan neighbouring entries. Block
    ''' 69 is FLASH_ADDR2, where CommSdm3R starts writing, and the table holds 134 entries, 0 to
    ''' 133.
    ''' </summary>
    Private ReadOnly cnvArrayBlkNoToAddr As UInt32() = New UInt32() _
                                            {BLK_NO_000_ADDR, BLK_NO_001_ADDR, BLK_NO_002_ADDR, BLK_NO_003_ADDR, BLK_NO_004_ADDR, BLK_NO_005_ADDR, BLK_NO_006_ADDR, BLK_NO_007_ADDR _
                                            , BLK_NO_008_ADDR, BLK_NO_009_ADDR, BLK_NO_010_ADDR, BLK_NO_011_ADDR, BLK_NO_012_ADDR, BLK_NO_013_ADDR, BLK_NO_014_ADDR, BLK_NO_015_ADDR _
                                            , BLK_NO_016_ADDR, BLK_NO_017_ADDR, BLK_NO_018_ADDR, BLK_NO_019_ADDR, BLK_NO_020_ADDR, BLK_NO_021_ADDR, BLK_NO_022_ADDR, BLK_NO_023_ADDR _
                                            , BLK_NO_024_ADDR, BLK_NO_025_ADDR, BLK_NO_026_ADDR, BLK_NO_027_ADDR, BLK_NO_028_ADDR, BLK_NO_029_ADDR, BLK_NO_030_ADDR, BLK_NO_031_ADDR _
                                            , BLK_NO_032_ADDR, BLK_NO_033_ADDR, BLK_NO_034_ADDR, BLK_NO_035_ADDR, BLK_NO_036_ADDR, BLK_NO_037_ADDR, BLK_NO_038_ADDR, BLK_NO_039_ADDR _
                                            , BLK_NO_040_ADDR, BLK_NO_041_ADDR, BLK_NO_042_ADDR, BLK_NO_043_ADDR, BLK_NO_044_ADDR, BLK_NO_045_ADDR, BLK_NO_046_ADDR, BLK_NO_047_ADDR _
                                            , BLK_NO_048_ADDR, BLK_NO_049_ADDR, BLK_NO_050_ADDR, BLK_NO_051_ADDR, BLK_NO_052_ADDR, BLK_NO_053_ADDR, BLK_NO_054_ADDR, BLK_NO_055_ADDR _
                                            , BLK_NO_056_ADDR, BLK_NO_057_ADDR, BLK_NO_058_ADDR, BLK_NO_059_ADDR, BLK_NO_060_ADDR, BLK_NO_061_ADDR, BLK_NO_062_ADDR, BLK_NO_063_ADDR _
                                            , BLK_NO_064_ADDR, BLK_NO_065_ADDR, BLK_NO_066_ADDR, BLK_NO_067_ADDR, BLK_NO_068_ADDR, BLK_NO_069_ADDR, BLK_NO_070_ADDR, BLK_NO_071_ADDR _
                                            , BLK_NO_072_ADDR, BLK_NO_073_ADDR, BLK_NO_074_ADDR, BLK_NO_075_ADDR, BLK_NO_076_ADDR, BLK_NO_077_ADDR, BLK_NO_078_ADDR, BLK_NO_079_ADDR _
                                            , BLK_NO_080_ADDR, BLK_NO_081_ADDR, BLK_NO_082_ADDR, BLK_NO_083_ADDR, BLK_NO_084_ADDR, BLK_NO_085_ADDR, BLK_NO_086_ADDR, BLK_NO_087_ADDR _
                                            , BLK_NO_088_ADDR, BLK_NO_089_ADDR, BLK_NO_090_ADDR, BLK_NO_091_ADDR, BLK_NO_092_ADDR, BLK_NO_093_ADDR, BLK_NO_094_ADDR, BLK_NO_095_ADDR _
                                            , BLK_NO_096_ADDR, BLK_NO_097_ADDR, BLK_NO_098_ADDR, BLK_NO_099_ADDR, BLK_NO_100_ADDR, BLK_NO_101_ADDR, BLK_NO_102_ADDR, BLK_NO_103_ADDR _
                                            , BLK_NO_104_ADDR, BLK_NO_105_ADDR, BLK_NO_106_ADDR, BLK_NO_107_ADDR, BLK_NO_108_ADDR, BLK_NO_109_ADDR, BLK_NO_110_ADDR, BLK_NO_111_ADDR _
                                            , BLK_NO_112_ADDR, BLK_NO_113_ADDR, BLK_NO_114_ADDR, BLK_NO_115_ADDR, BLK_NO_116_ADDR, BLK_NO_117_ADDR, BLK_NO_118_ADDR, BLK_NO_119_ADDR _
                                            , BLK_NO_120_ADDR, BLK_NO_121_ADDR, BLK_NO_122_ADDR, BLK_NO_123_ADDR, BLK_NO_124_ADDR, BLK_NO_125_ADDR, BLK_NO_126_ADDR, BLK_NO_127_ADDR _
                                            , BLK_NO_128_ADDR, BLK_NO_129_ADDR, BLK_NO_130_ADDR, BLK_NO_131_ADDR, BLK_NO_132_ADDR, BLK_NO_133_ADDR}


    ''' <summary>
    ''' Number of write-and-verify attempts WriteWithVerify makes for one page before it reports
    ''' failure.
    ''' </summary>
    Private Const MAX_RETRY_CNT As Integer = 3
    ''' <summary>
    ''' Progress weight of one 32KB block, on top of one unit per 256-byte page.
    ''' </summary>
    Private Const Blk_RATE As Integer = 5

#Region "Transmit Firmware from PC to SDM-3R"
    ''' <summary>
    ''' The most recent page read from MotFileLib, shared between CommSdm3R and the verify step.
    ''' </summary>
    Private strBin As Byte()
    ''' <summary>
    ''' VB sizes this 0 to MAX_RETRY_CNT (4 elements). CommSdm3R only increments the last element,
    ''' once per failed page.
    ''' </summary>
    Private retryCnt(MAX_RETRY_CNT) As Integer
#End Region

    ''' <summary>
    ''' Signatures for Invoke and BeginInvoke, so the background port thread can update the combo
    ''' box and the log box on the form's thread.
    ''' </summary>
    Public Delegate Sub DelegateStr(ByVal s1 As String)
    Public Delegate Sub DelegateStr2(ByVal s1 As String, ByVal s2 As Color)
    Public Delegate Sub DelegateInt(ByVal s1 As Integer)
    Public Delegate Sub DelegateNone()

    Private Sub frmSDM3RUpd_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Appends the fixed P.No. to the window title.
        Me.Text = Me.Text & " [P.No." & P_NO & "]"

        ' CurDir is the working directory, not necessarily the executable's folder. CheckSum.exe,
        ' by contrast, is looked up under Application.StartupPath.
        m_ApplicationStartupPath = CurDir()

        FILE_PATH_INIFILE = m_ApplicationStartupPath & "\" & FILE_NAME_INIFILE

        ' A missing ini only shows a message. The settings keep their defaults, so ChkIniFileData
        ' rejects a later Start with "Invalid IniFile data".
        If LoadIniFile() = False Then
            MessageBox.Show("""" & FILE_NAME_INIFILE & """ doesn't exist", "SDM-3R Firmware Updater", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If

        cngStatus(eFW_Update_StatusType.FW_UPDATE_STATUS_IDLE)

        Dim logFileName As String
        Dim logMode As General.AppLog.EnumLogMode = General.AppLog.EnumLogMode.RELEASE
        Dim localDateTimeStr As String

        m_AppLog = New General.AppLog()
        m_AppLog.Mode = logMode

        ' The sortable "s" format, with '-' and ':' removed and 'T' replaced by '-', gives a
        ' yyyyMMdd-HHmmss stamp, so each run gets its own system log.
        localDateTimeStr = Format$(Now, "s").Replace("-", "")
        localDateTimeStr = localDateTimeStr.Replace(":", "")
        localDateTimeStr = localDateTimeStr.Replace("T", "-")

        logFileName = m_ApplicationStartupPath & "\" & COMMON_FILE_NAME & "sys" & localDateTimeStr & ".log"
        m_AppLog.Open(logFileName, OpenMode.Output)

        m_AppLog.WriteLine(General.AppLog.EnumLogMode.RELEASE, "Start " & Application.ProductVersion)

        ' Lets the scanner probe ports from the first pass on.
        m_EnableComCheck = True
        m_COMCheckThread = New System.Threading.Thread(AddressOf ComCheckStart)
        ' As a background thread it does not keep the process alive after the form closes.
        m_COMCheckThread.IsBackground = True
        m_COMCheckThread.Name = "ComCheckStart"
        m_COMCheckThread.Start()      'start without call Join method

    End Sub

#Region "CheckCommReport"

    ''' <summary>
    ''' Restarts ComCheck whenever it throws, so scanning never stops for the life of the process.
    ''' Each restart waits ComCheck's initial 3 seconds again.
    ''' </summary>
    Private Sub ComCheckStart()
        Do
            Try
                ComCheck()
            Catch ex As UnauthorizedAccessException
                'An UnauthorizedAccessException exception is thrown if the SerialPort or some other process already has
                'the specified COM port open.
                m_AppLog.WriteLine(General.AppLog.EnumLogMode.RELEASE, "UnauthorizedAccessException")
            Catch ex As Exception
                m_AppLog.WriteLine(General.AppLog.EnumLogMode.RELEASE, ex.Message & vbCrLf & ex.StackTrace)
            End Try
            Application.DoEvents()
            Threading.Thread.Sleep(100)
        Loop
    End Sub

    Private Sub ComCheck()
        Dim findPno As String = Nothing
        Dim lastCheckedTime As DateTime

        ' Gives the form time to finish loading before the first scan touches cmbCOM.
        Threading.Thread.Sleep((COMM_CHECK_INTERVAL + 2) * 1000)
        lastCheckedTime = Now

        Do
            ' lastCheckedTime is the time of the next scan, not of the last one. The 100 ms sleeps
            ' below poll until that time arrives.
            If Now >= lastCheckedTime Then
                Try
                    ' GetCommPort always returns True, so this inner loop runs one scan per pass.
                    Do Until GetCommPort()
                        Application.DoEvents()
                        Threading.Thread.Sleep(10)
                    Loop
                    ' The next scan is due COMM_CHECK_INTERVAL seconds after this one finishes.
                    lastCheckedTime = Now.AddSeconds(COMM_CHECK_INTERVAL)
                Catch ex As UnauthorizedAccessException
                    'An UnauthorizedAccessException exception is thrown if the SerialPort or some other process already has
                    'the specified COM port open.
                    m_AppLog.WriteLine(General.AppLog.EnumLogMode.RELEASE, "UnauthorizedAccessException")
                Catch ex As Exception
                    m_AppLog.WriteLine(General.AppLog.EnumLogMode.RELEASE, ex.Message & vbCrLf & ex.StackTrace)
                End Try
            End If
            Threading.Thread.Sleep(100)
        Loop
    End Sub

    'Return True if something changed.
    Private Function GetCommPort() As Boolean
        ' Scans USB devices for the FTDI VID/PID, maps each match through the registry to its COM
        ' port name, probes ports not yet listed, and finally removes listed ports that were not
        ' seen. Unexpected exceptions are logged and swallowed.
        Dim vidPid As String = ""
        Dim iPos As Integer
        Dim i As Integer
        Dim instancePath As String = ""
        Dim key As String = ""
        Dim connectFlg As Boolean = True

        Try
            'check COMs in listbox
            Dim listedCOM(cmbCOM.Items.Count) As String
            ' Snapshot of the listed ports. Each port found during the scan is blanked here, so
            ' only the unseen ones are left for the removal pass at the end.
            For i = 0 To cmbCOM.Items.Count - 1
                listedCOM(i) = cmbCOM.Items.Item(i)
            Next

            Dim dep As String
            'ManagementObjectSearcher will search for the elements specified by the query.
            Dim searcher As New System.Management.ManagementObjectSearcher("root\CIMV2", "SELECT * FROM Win32_USBControllerDevice")

            ' One row per USB controller/device link. Its Dependent property holds the device's
            ' object path.
            Dim queryCollection As System.Management.ManagementObjectCollection = searcher.Get()
            Dim m As System.Management.ManagementObject
            'Check whether the object exist
            '====================Check SDM-3R existence===========================

            For Each m In queryCollection
                ' Upper-cased so the upper-case VIDPID_FTDI text matches whatever case Windows
                ' reports.
                dep = CType(m("Dependent"), String).ToUpper
                'Return 0 if not found.
                'Return the offset(starts at 1) from the left end if found.
                iPos = InStr(dep, VIDPID_FTDI)
                If iPos <> 0 Then
                    ' Keeps the text from the VID/PID match to the end and drops the trailing
                    ' character. The result names the device instance under the FTDIBUS enum key.
                    vidPid = Mid(dep, iPos)
                    vidPid = Mid(vidPid, 1, Len(vidPid) - 1)
                    key = "SYSTEM\CurrentControlSet\Enum\FTDIBUS\" + vidPid + "\Device Parameters"
                End If

                If iPos <> 0 Then
                    ' Returns Nothing when the key does not exist, for example when the user
                    ' cannot read it. The device is then skipped.
                    Dim regKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(key)

                    If Not regKey Is Nothing Then
                        Dim names As String()
                        names = regKey.GetValueNames()

                        ' Only the PortName value matters. It holds the COM name that the combo
                        ' box lists.
                        For i = 0 To names.GetUpperBound(0)
                            If names(i) = "PortName" Then
                                Dim pt As String
                                Dim connected As Boolean
                                Dim k As Integer
                                pt = CType(regKey.GetValue(names(i)), String)

                                connected = False
                                'check if existing
                                For k = 0 To cmbCOM.Items.Count - 1
                                    ' A port already in the list is only marked as seen; it is not
                                    ' probed again.
                                    If cmbCOM.Items.Item(k).ToString() = pt Then
                                        connected = True
                                        'Erase element from the array
                                        listedCOM(k) = ""
                                    End If
                                Next

                                ' Only unlisted ports are probed, and only while probing is
                                ' enabled. That keeps the scanner from opening the port of a
                                ' device that is already identified.
                                If m_EnableComCheck AndAlso Not connected Then
                                    ' Opens the port and sends a model query. The port is listed
                                    ' only if the reply names an SDM-3R.
                                    If FTDIisSDM(pt) Then
                                        cmbCOM_Add(pt)
                                        WriteLogList(pt & " SDM-3R connected.", Color.Green)
                                    End If
                                End If
                            End If
                        Next
                        ' The key is closed before the next device. The WMI collection and
                        ' searcher are disposed once the loop ends.
                        regKey.Close()
                    End If
                End If
            Next
            queryCollection.Dispose()
            searcher.Dispose()

            ' Entries still non-empty in listedCOM are ports no longer found; in manual mode, which
            ' lists every serial port, only those the machine no longer has. They are removed
            ' from the highest index down, so RemoveAt does not shift entries not yet visited.
            For i = cmbCOM.Items.Count - 1 To 0 Step -1
                If listedCOM(i) <> "" AndAlso (chkAutoDetect.Checked OrElse Array.IndexOf(System.IO.Ports.SerialPort.GetPortNames, listedCOM(i)) < 0) Then
                    cmbCOM_Remove(i)
                    WriteLogList(listedCOM(i) & " SDM-3R disconnected.", Color.Green)
                End If
            Next
        Catch ex As UnauthorizedAccessException
            'An UnauthorizedAccessException exception is thrown if the SerialPort or some other process already has
            'the specified COM port open.
            'When SerialPort_Tick method runs, the FTDIisSDM method will check the COM port. 
            'Therefore maybe the UnauthorizedAccessException has occurred if the buffer had been cleared when SendCommand is running.
            m_AppLog.WriteLine(General.AppLog.EnumLogMode.DEBUG, "Catch UnauthorizedAccessException")
        Catch ex As Threading.ThreadAbortException
            'Nothing to do.
        Catch ex As Exception
            m_AppLog.WriteLine(General.AppLog.EnumLogMode.RELEASE, ex.Message & vbCrLf & ex.StackTrace)
        End Try

        ' connectFlg keeps its initial True on every path.
        Return (connectFlg)
    End Function

    Private Function FTDIisSDM(ByVal pt As String) As Boolean
        ' Deadline for opening the port, one second from now.
        Dim time As DateTime = Now.AddSeconds(1)
        Dim SdmFlag As Boolean = False

        Dim serial As New System.IO.Ports.SerialPort
        Dim retStr As String = ""
        Dim cmdStr As String = ""

        Try
            ' The probe line settings: 115200 baud, 8 data bits, even parity, one stop bit.
            ' SerialPort1 is expected to use the same settings when transferring.
            serial.PortName = pt
            serial.BaudRate = 115200
            serial.DataBits = 8
            serial.Parity = System.IO.Ports.Parity.Even
            serial.StopBits = System.IO.Ports.StopBits.One

            Do 'Try to Open the COM port
                ' Open throws if another process holds the port. The Catch then logs it and the
                ' function falls through to its default return of False.
                serial.Open()
                serial.DtrEnable = True
                serial.RtsEnable = True

                If serial.IsOpen Then
                    Exit Do
                End If
                System.Threading.Thread.Sleep(10)
                Application.DoEvents()
                ' Wait at most 1 second.
                If Now > time Then
                    Exit Do
                End If
            Loop

            ' Fixed probe frame with device address 0001 and a precomputed sum. It asks the same
            ' RC,R question as CommSdm3R's model check.
            cmdStr = Chr(&H2) & "0001RC,R," & Chr(&H3) & "FB" & Chr(&H4)
            CmdSend(serial, cmdStr, retStr)

            ' A matching reply splits into exactly four comma fields: the STX/address/"RC" head,
            ' "R", the model name, and the tail that carries ETX, sum and EOT. The model must be
            ' the third field.
            Dim idList() As String = retStr.Split(",")
            If idList.Length = 4 Then
                If idList(2) = RB_DISP_SDM_3R Then
                    SdmFlag = True
                End If
            End If
            Return SdmFlag

        Catch ex As Exception
            m_AppLog.WriteLine(General.AppLog.EnumLogMode.RELEASE, ex.Message & vbCrLf & ex.StackTrace)
        Finally
            ' The port is closed on every path, including the early Return, so the later
            ' SendCommand calls can open it through SerialPort1.
            serial.Close()
        End Try
    End Function

#End Region

#Region "Common functions"
    ''' <summary>
    ''' Sends cmdStr as it is and gathers the reply into retStr until an EOT arrives as the last
    ''' character or one second passes. retStr ends up holding whatever arrived, possibly partial or
    ''' empty.
    ''' </summary>
    Private Sub CmdSend(ByVal l_Serial As System.IO.Ports.SerialPort, ByVal cmdStr As String, ByRef retStr As String)
        Dim doLoop As Boolean = True
        Dim time As DateTime

        ' Clears stale bytes, so an old reply cannot be taken as the answer to this command.
        l_Serial.DiscardOutBuffer()
        l_Serial.DiscardInBuffer()

        l_Serial.Write(cmdStr)
        retStr = ""
        time = Now.AddSeconds(1)
        Do While Now < time
            ' Checked before reading, so the loop stops one poll after the EOT has arrived.
            If Strings.Right(retStr, 1) = Chr(&H4) Then
                doLoop = False
                Exit Do
            End If
            System.Threading.Thread.Sleep(10)
            If l_Serial.BytesToRead > 0 Then
                retStr = retStr & l_Serial.ReadExisting()
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Parses the image file limited to the configured address window. Returns False when parsing
    ''' throws or when the data is larger than MaxDataSize.
    ''' </summary>
    Private Function LoadMotFile() As Boolean
        Dim retVal As Boolean = True
        Dim startAddr As ULong
        Dim endAddr As ULong
        Dim dataSize As ULong

        Try
            Dim motFile As String = IniFileInfo.Sdm3r.MotFilePath
            startAddr = IniFileInfo.Sdm3r.Sdm3rStartAddr
            dataSize = IniFileInfo.Sdm3r.MaxDataSize
            ' For example, start 0xFFE00000 with MaxDataSize 0x100000 gives an end of 0xFFF00000.
            ' ULong keeps the sum from overflowing. Sdm3rEndAddr from the ini is not used here.
            endAddr = startAddr + dataSize

            ' Loads the image into MotFileLib. CommSdm3R later reads its length and its bytes from
            ' there.
            MotFileLib.Analyze(motFile, startAddr, endAddr, True)

            'check address and data size
            If dataSize < MotFileLib.GetDataLength() Then
                retVal = False
            End If
        Catch ex As Exception
            ' Any parse error counts as an invalid file. The caller logs "Invalid mot file."
            retVal = False
        Finally
        End Try

        Return retVal
    End Function

    ''' <summary>
    ''' Fills IniFileInfo.Sdm3r from the SDM-3R section. Returns False only when the file is
    ''' missing, and a parse failure propagates to the caller.
    ''' </summary>
    Private Function LoadIniFile() As Boolean
        Dim cIniFile As New IniFileLibrary.IniFile
        Dim Sdm3rPath As String

        LoadIniFile = True
        If System.IO.File.Exists(FILE_PATH_INIFILE) = True Then
            ' Read with the system default ANSI encoding. ChkMotFile writes with the same
            ' encoding.
            cIniFile.Init(FILE_PATH_INIFILE, Nothing, System.Text.Encoding.Default)

            Sdm3rPath = cIniFile.ReadString(INIFILE_SECTION_SDM_3R, INIFILE_KEY_ROM_FILE)
            IniFileInfo.Sdm3r.MotFilePath = Sdm3rPath

            ' Values are hexadecimal without a prefix. "FFE00000", for example, parses to
            ' 0xFFE00000. The result is narrowed to UInteger, so a value above 0xFFFFFFFF throws.
            IniFileInfo.Sdm3r.Sdm3rStartAddr = Convert.ToUInt64(cIniFile.ReadString(INIFILE_SECTION_SDM_3R, INIFILE_KEY_SDM_3R_START_ADDR), 16)
            IniFileInfo.Sdm3r.Sdm3rEndAddr = Convert.ToUInt64(cIniFile.ReadString(INIFILE_SECTION_SDM_3R, INIFILE_KEY_SDM_3R_END_ADDR), 16)
            IniFileInfo.Sdm3r.MaxDataSize = Convert.ToUInt64(cIniFile.ReadString(INIFILE_SECTION_SDM_3R, INIFILE_KEY_MAX_DATA_SIZE), 16)
        Else
            LoadIniFile = False
        End If

        Return LoadIniFile
    End Function

    Private Function ChkTargetDataType() As Boolean
        Dim result As Boolean = True

        ' Only the SDM-3R target is used. Its value 3 becomes the type digit in the EN,S and EN,E
        ' commands, and the check always passes.
        TargetDataType = eTargetDataType.TARGET_DATA_SDM_3R

        Return result
    End Function

    Private Function ChkMotFile() As Boolean
        Dim result As Boolean = False

        ' The path in the text box wins over the ini. When it differs, it is written back to the
        ' ini and becomes the path that LoadMotFile parses.
        If System.IO.File.Exists(Me.txtFilePath.Text) = True Then
            result = True
            If Me.txtFilePath.Text <> IniFileInfo.Sdm3r.MotFilePath Then
                Dim cIniFile As New IniFileLibrary.IniFile
                cIniFile.Init(FILE_PATH_INIFILE, Nothing, System.Text.Encoding.Default)
                cIniFile.WriteString(INIFILE_SECTION_SDM_3R, INIFILE_KEY_ROM_FILE, Me.txtFilePath.Text)
                IniFileInfo.Sdm3r.MotFilePath = Me.txtFilePath.Text
            End If
        End If

        Return result
    End Function

    Private Function ChkIniFileData() As Boolean
        Dim result As Boolean = True

        ' Or evaluates all three tests. Any zero or empty setting blocks the transfer.
        If (TARGET_ROM_VER = 0) _
        Or (IniFileInfo.Sdm3r.MotFilePath = "") _
        Or (IniFileInfo.Sdm3r.MaxDataSize = 0) Then
            result = False
        End If

        Return result
    End Function

    ''' <summary>
    ''' Runs the checks in order and stops at the first failure: port chosen, target, ini values,
    ''' file present, file parsed. Only then does it lock the UI and run CommSdm3R on the UI thread.
    ''' Returns True only when the transfer finished.
    ''' </summary>
    Private Function TransmitToSdm3r() As Boolean
        Dim FwUpdateErr As Boolean = False
        Dim retVal As Boolean = False

        ' cmbCOM.Text is empty until a port is selected or typed.
        If cmbCOM.Text = "" Then
            WriteLogList("No COM port.", Color.Red)
            Return retVal
        ElseIf ChkTargetDataType() = False Then
            WriteLogList("Target data don't check.", Color.Red)
            Return retVal
        ElseIf ChkIniFileData() = False Then
            WriteLogList("Invalid IniFile data.", Color.Red)
            Return retVal
        ElseIf ChkMotFile() = False Then
            WriteLogList("Mot File doesn't exist.", Color.Red)
            Return retVal
        ElseIf Not LoadMotFile() Then 'updates class objects
            WriteLogList("Invalid mot file.", Color.Red)
            Return retVal
        Else

            FwUpdateErr = False
            ' SerialPort1 is opened and closed inside CommSdm3R. Only the port name is set here.
            SerialPort1.PortName = cmbCOM.Text

            cngStatus(eFW_Update_StatusType.FW_UPDATE_STATUS_TRANSMITTING_PC_TO_SDM3R)

            ' Abort replaces Start for the duration of the transfer. The DoEvents calls inside
            ' CommSdm3R let its click through.
            btnAbort.Visible = True
            btnAbort.Focus()
            btnStart.Visible = False

            ' Locks every input that could change the file, the expected values or the port while
            ' the transfer runs.
            txtFilePath.Enabled = False
            btnBrowse.Enabled = False
            txtPnoNew.Enabled = False
            txtSumNew.Enabled = False
            cmbCOM.Enabled = False
            chkAutoDetect.Enabled = False

            '=== Transmit to SDM-3R. ===
            FwUpdateErr = CommSdm3R()

            txtFilePath.Enabled = True
            btnBrowse.Enabled = True
            txtPnoNew.Enabled = True
            txtSumNew.Enabled = True
            ' In auto-detect mode the port list stays read-only, as chkAutoDetect_CheckedChanged
            ' set it.
            cmbCOM.Enabled = Not chkAutoDetect.Checked
            chkAutoDetect.Enabled = True

            btnStart.Visible = True
            btnStart.Focus()

            ' Cleared so that an abort during this run does not cancel the next one.
            m_Abort = False
            btnAbort.Visible = False

            cngStatus(eFW_Update_StatusType.FW_UPDATE_STATUS_IDLE)

            ' CommSdm3R returns True on success, so False here means the transfer failed or was
            ' aborted.
            If FwUpdateErr = False Then
                Return retVal
            End If
            retVal = True
        End If

        Return retVal
    End Function

    Private Sub cngStatus(ByVal afterStatus As eFW_Update_StatusType)
        'Nothing to do. Leave this empty.
    End Sub
#End Region

#Region "Common functions(Communication with SDM-3R)"
    ''' <summary>
    ''' Frames cmd as STX, "0000", cmd, ETX, two hex sum digits, EOT, and writes it on the already
    ''' open SerialPort1. It then collects reply bytes until a chunk containing EOT arrives. Returns
    ''' False with an empty strRecvData on timeout, and False on an exception.
    ''' </summary>
    Private Function SendCommand(ByVal cmd As String, ByRef strRecvData As String) As Boolean
        Dim strCmd As String
        Dim strSum As String
        Dim ReadBuf() As Byte
        Dim TmpStr As String
        Dim i As Integer
        Dim EotPos As Integer
        Dim RcvBytes As Integer
        Dim retSts As Boolean = False

        Try
            strCmd = Chr(&H2) & "0000" & cmd & Chr(&H3)
            ' Pads to at least two hex digits and keeps the last two. A sum of 0x5 becomes "05",
            ' and 0xAB ("0AB") becomes "AB".
            strSum = "0" & Hex(CalcSum(strCmd))
            strSum = strSum.Substring(strSum.Length - 2, 2)
            strCmd = strCmd & strSum & Chr(&H4)

            SerialPort1.Write(strCmd)

            strRecvData = ""
            '
            For i = 0 To 299
                ' Up to 300 polls 10 ms apart, about 3 seconds. Each chunk resets the counter, so
                ' the limit applies to silence rather than to the whole reply.
                RcvBytes = SerialPort1.BytesToRead
                If RcvBytes > 0 Then
                    ReDim ReadBuf(RcvBytes - 1)
                    SerialPort1.Read(ReadBuf, 0, RcvBytes)
                    ' Each chunk is decoded as Shift-JIS on its own. A multi-byte character split
                    ' across two reads would decode wrongly.
                    TmpStr = System.Text.Encoding.GetEncoding("SHIFT-JIS").GetString(ReadBuf)
                    strRecvData = strRecvData & TmpStr

                    ' Check End mark
                    EotPos = InStr(TmpStr, Chr(&H4))
                    ' Only the newest chunk is searched for EOT, which is enough because EOT is
                    ' the last byte of a frame.
                    If EotPos > 0 Then
                        retSts = True
                        Exit For
                    End If

                    ' Refresh Counter
                    i = 0
                End If
                Threading.Thread.Sleep(10)
            Next
            '
            If retSts = False Then
                ' A timed-out partial reply is discarded, so callers get an empty string that
                ' CheckSum rejects.
                strRecvData = ""
            End If
            '
            SendCommand = retSts
        Catch ex As Exception
            ' Port errors such as a closed port end here. They are logged and reported as a failed
            ' command.
            m_AppLog.WriteLine(General.AppLog.EnumLogMode.RELEASE, ex.Message & vbCrLf & ex.StackTrace)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Frame sum: the two's complement of the byte sum of STX through ETX.
    ''' </summary>
    Private Function CalcSum(ByVal frame As String) As Integer
        Dim sum As Integer = 0
        Dim c As Char

        For Each c In frame
            sum = sum + AscW(c)
        Next
        ' Example: a byte sum of 0x2C3 has low byte 0xC3, and 0x100 - 0xC3 = 0x3D. A low byte of 0
        ' gives 0x100, which the final mask turns back into 0.
        Return (&H100 - (sum And &HFF)) And &HFF
    End Function

    ''' <summary>
    ''' True only for a whole reply frame, STX ... ETX, two sum digits and EOT, whose sum digits match
    ''' CalcSum over STX through ETX. An empty or cut-off reply gives False.
    ''' </summary>
    Private Function CheckSum(ByVal strResp As String) As Boolean
        Dim etxPos As Integer = strResp.IndexOf(Chr(&H3))

        ' The frame must end exactly at EOT, three characters after ETX: ETX, two sum digits, EOT.
        ' Extra bytes after EOT also fail.
        If Not strResp.StartsWith(Chr(&H2)) OrElse etxPos < 0 OrElse strResp.Length <> etxPos + 4 _
        OrElse strResp(etxPos + 3) <> Chr(&H4) Then
            Return False
        End If
        ' "X2" produces the same two upper-case digits that SendCommand's Hex formatting builds.
        Return strResp.Substring(etxPos + 1, 2) = CalcSum(strResp.Substring(0, etxPos + 1)).ToString("X2")
    End Function

    ''' <summary>
    ''' Reply data: the text after STX, the four-character address and the echoed five-character
    ''' command (offset 10), up to ETX. A short reply gives "".
    ''' </summary>
    Private Function GetCmdData(ByVal strResp As String) As String
        ' Mid is 1-based, so 11 skips the ten leading characters. For STX "0000" "VP,R," "1234"
        ' ETX…, the result is "1234". Mid past the end gives "", so a short reply yields "".
        Dim data As String = Mid(strResp, 11)
        Dim etxPos As Integer = data.IndexOf(Chr(&H3))

        If etxPos >= 0 Then
            data = data.Substring(0, etxPos)
        End If
        Return data
    End Function

    ''' <summary>
    ''' Finds the block whose range holds addr. Returns False only when addr is below
    ''' FLASH_USER_AREA_START_ADDR, and then blkNo is left unchanged.
    ''' </summary>
    Private Function cnvBlkStartAddrToNo(ByVal addr As UInt32, ByRef blkNo As UInt32) As Boolean
        Dim idx As Int16
        Dim result As Boolean = False 'default
        Dim blkAddr As UInt32
        Dim nextBlkAddr As UInt32

        If (addr < FLASH_USER_AREA_START_ADDR) Or (FLASH_USER_AREA_END_ADDR < addr) Then
            Return result
        End If

        ' Scans from block 133 (lowest address) upward in address. Each range is half-open,
        ' running from its own start to the start of the block one index lower.
        For idx = (cnvArrayBlkNoToAddr.Length - 1) To 0 Step -1
            ' Index 0 has no upper neighbour, so any address not matched earlier, at or above
            ' block 1's end, lands in block 0.
            If idx = 0 Then 'found
                blkNo = idx
                result = True
                Exit For
            End If

            blkAddr = cnvArrayBlkNoToAddr(idx)
            nextBlkAddr = cnvArrayBlkNoToAddr(idx - 1)
            'check address range
            If (blkAddr <= addr) And (addr < nextBlkAddr) Then
                blkNo = idx
                result = True
                Exit For
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Runs the whole transfer on the open SerialPort1 and reports each step through WriteLogList.
    ''' Returns True only after EN,E succeeds. A failure or exception returns False; an abort jumps
    ''' to ERR_END and also returns False. The Finally closes the port and resets the bar on every
    ''' path.
    ''' </summary>
    Private Function CommSdm3R() As Boolean
        Dim startAddr As UInt32
        Dim i As Int64
        Dim cntMotBlocks As UInt32
        Dim endBlkCntPc As UInt32
        Dim ret2Sts As Boolean
        Dim fwUpErr As Boolean = False
        Dim pageNo As UInt32
        Dim cntAllBytes As UInt32
        Dim blkNo As UInt32
        Dim blkNoStart As UInt32
        Dim blkNoEnd As UInt32
        Dim startBlkCntTarget As UInt32
        Dim endBlkCntTarget As UInt32
        Dim loopCount As UInt32
        Dim sentPages As Integer
        Dim intPercentage As UInt32
        Dim oldPercentage As UInt32
        Dim nowPercentage As UInt32 'use for "%"
        Dim progressCount As UInt32
        Dim motBlocksSent As UInt32
        Dim strCmd As String
        Dim writeCount As Integer
        Dim addr1 As String
        Dim strOffset As String
        Dim strBinData As String
        Dim strCmd2 As String
        Dim binData As String
        Dim strResp As String
        Dim strErr As String

        WriteLogList("Transmission start.", Color.Black)
        WriteLogList("Don't turn off the SDM-3R", Color.Red)

        Try
            ' Throws if the port is busy or gone. The Catch then logs "Comm fail" and the method
            ' returns False.
            SerialPort1.Open()

            ret2Sts = False

            '----- check SDM-3R ready -----
            '----- exit ENG Mode -----
            strResp = ""
            ' The first four commands are a readiness check. EN,S only runs once all of them get a
            ' valid frame and the data is not a NAK.
            If SendCommand("PC,E,", strResp) = False _
            Or CheckSum(strResp) = False Then
                WriteLogList("Comm fail (PCE).", Color.Transparent)
                Exit Try
            End If

            '----- PC send command -----
            If SendCommand("PC,S,", strResp) = False _
            Or CheckSum(strResp) = False _
            Or GetCmdData(strResp) = Chr(&H15) Then
                WriteLogList("Comm fail (PCS).", Color.Transparent)
                Exit Try
            End If

            '----- Check Read Data -----
            If SendCommand("RC,R,", strResp) = False _
            Or CheckSum(strResp) = False _
            Or GetCmdData(strResp) = Chr(&H15) Then
                WriteLogList("Comm fail (RCR).", Color.Transparent)
                Exit Try
            End If

            '----- VP Read -----
            If SendCommand("VP,R,", strResp) = False _
            Or CheckSum(strResp) = False _
            Or GetCmdData(strResp) = Chr(&H15) Then
                WriteLogList("Comm fail (VPR).", Color.Transparent)
                Exit Try
            End If

            ' VP data is parsed as a decimal integer, and anything below TARGET_ROM_VER is
            ' refused. A non-numeric reply throws; the Catch logs it and the method returns False.
            If Int64.Parse(GetCmdData(strResp)) < TARGET_ROM_VER Then
                WriteLogList("Old version.", Color.Red)
                Exit Try
            End If

            ' Data Length Address
            startAddr = FLASH_ADDR2

            ' SDM MOT File Data Length
            cntAllBytes = MotFileLib.GetDataLength(True)

            ' SDM MOT File Data 32KB Blocks, and the block after the last whole one, which the
            ' loop below visits too
            cntMotBlocks = cntAllBytes \ FLASH_SIZE_BLOCK_32KB + 1

            ' SDM MOT File Data Blocks per 256 BYTES
            endBlkCntPc = cntAllBytes \ FLASH_SIZE_PAGE

            ' Get Start Block No.
            cnvBlkStartAddrToNo(startAddr, blkNoStart)

            ' Get End Block No.
            cnvBlkStartAddrToNo(startAddr + cntAllBytes, blkNoEnd)

            ' Get Start Block Count
            startBlkCntTarget = (startAddr - FLASH_ADDR1) \ FLASH_SIZE_PAGE

            ' Start Count
            pageNo = startBlkCntTarget

            ' Set End Count
            endBlkCntTarget = (startAddr - FLASH_ADDR1) \ FLASH_SIZE_PAGE + cntAllBytes \ FLASH_SIZE_PAGE

            '----- enable Data write area. -----
            '
            strBinData = ((CInt(TargetDataType)).ToString("D")).PadLeft(1, "0"c) & ","
            strBinData = strBinData & (startBlkCntTarget.ToString("X")).PadLeft(4, "0"c) & ","
            strBinData = strBinData & (cntAllBytes.ToString("X")).PadLeft(6, "0"c)
            ' The parameter is "type,startPage,length" in hex. For a 0x100000-byte image this
            ' gives "3,2000,100000". A refusal echoes the same text followed by NAK.
            If SendCommand("EN,S," & strBinData, strResp) = False _
            Or CheckSum(strResp) = False _
            Or GetCmdData(strResp) = strBinData & Chr(&H15) Then
                WriteLogList("Comm fail (ENS).", Color.Transparent)
                Exit Try
            End If

            ' From here on ret2Sts tracks the outcome of the latest block.
            ret2Sts = True

            ' The blocks go from blkNoStart down to blkNoEnd, since lower numbers are higher
            ' addresses. For a 0x100000-byte image that is block 69 (FLASH_ADDR2) down to block 37
            ' (0xFFF00000). Page numbers run from 0x2000 up to, but not including, 0x3000.
            blkNo = blkNoStart
            motBlocksSent = 0
            progressCount = 0
            oldPercentage = 0
            strErr = ""
            '
            ' Writes SDM-3R.
            strOffset = "0001"
            Me.pBar.Maximum = 100
            Do While True
                ' Progress is weighted as one unit per 256-byte page plus Blk_RATE units per 32KB
                ' block. For a 0x100000-byte image, cntMotBlocks = 33 and endBlkCntPc = 4096, so
                ' the divisor is 33 * 5 + 4096 = 4261. Each finished block then adds 128 + 5 = 133
                ' to progressCount, and the block after them, only erased, adds the last 5 that
                ' reach exactly 100.
                nowPercentage = CUInt((progressCount * 100) / (cntMotBlocks * Blk_RATE + endBlkCntPc))
                If oldPercentage <> nowPercentage Then
                    oldPercentage = nowPercentage
                End If
                '
                Me.pBar.Value = nowPercentage

                ' The loop stops only after blkNoEnd itself has been handled. blkNoEnd is the
                ' block holding the first address past the data, which is erased even when no page
                ' of it is written.
                If (blkNo < blkNoEnd) Then
                    ' OK. All Finish!
                    Exit Do
                End If
                ret2Sts = True 'OK
                sentPages = motBlocksSent
                My.Application.DoEvents()

                ' CMD "EL,C,"
                strCmd = blkNo.ToString("X").PadLeft(4, "0"c) & ","
                ' EL,C names the block number as four hex digits plus a fixed offset. For block 69
                ' the command is "EL,C,0045,0001".
                If SendCommand("EL,C," & strCmd & strOffset, strResp) = False _
                Or CheckSum(strResp) = False _
                Or GetCmdData(strResp) = strCmd & strOffset & Chr(&H15) Then
                    WriteLogList("Comm fail (ELC).", Color.Transparent)
                    ret2Sts = False
                    Exit Do
                End If
                ' Only pages below endBlkCntTarget are written. A block lying wholly past the data
                ' is only erased.
                If pageNo < endBlkCntTarget _
                Then
                    ' Block Write(Send to RAM).
                    For loopCount = 0 To (FLASH_SIZE_BLOCK_32KB \ FLASH_SIZE_PAGE) - 1
                        My.Application.DoEvents()
                        ' Stops in the middle of a block once the last page of the image has been
                        ' sent.
                        If pageNo = endBlkCntTarget Then 'check end address already?
                            Exit For
                        End If
                        writeCount = FLASH_SIZE_PAGE
                        ' The page number of startAddr from FLASH_ADDR1, as four hex digits. It
                        ' always equals pageNo here; the first page is "2000".
                        addr1 = (((startAddr - FLASH_ADDR1) \ FLASH_SIZE_PAGE).ToString("X")).PadLeft(4, "0"c)
                        strCmd = "EL,W," & addr1 & ","

                        ' The next 256 bytes of the image, in file order. The retry path
                        ' repositions this stream.
                        strBin = MotFileLib.Read(FLASH_SIZE_PAGE)
                        For i = 0 To writeCount - 1
                            ' Two upper-case hex digits per byte, so 0x0A becomes "0A" and a page
                            ' fills 512 characters after "EL,W,addr,".
                            binData = "0" & Hex(strBin(i))
                            binData = binData.Substring(binData.Length - 2, 2)
                            strCmd = strCmd & binData
                        Next
                        '
                        If writeCount < FLASH_SIZE_PAGE Then
                            For i = writeCount To FLASH_SIZE_PAGE - 1
                                strCmd = strCmd & "FF"
                            Next
                        End If
                        ' The read-back command for the same page. WriteWithVerify compares its
                        ' reply against strBin.
                        strCmd2 = "EL,R," & addr1
                        ' pageNo counts pages from FLASH_ADDR1, starting at startBlkCntTarget.
                        ret2Sts = WriteWithVerify(strCmd, strCmd2, addr1, writeCount, pageNo, strBin, strErr)
                        If ret2Sts = False Then
                            WriteLogList(strErr, Color.Transparent)
                            retryCnt(MAX_RETRY_CNT) = retryCnt(MAX_RETRY_CNT) + 1
                            ' The block is erased and written again from its first page, so the
                            ' page counter, the address and the file position go back to it.
                            pageNo = pageNo - loopCount
                            startAddr = startAddr - loopCount * FLASH_SIZE_PAGE
                            MotFileLib.ReadRewind()
                            MotFileLib.Read((pageNo - startBlkCntTarget) * FLASH_SIZE_PAGE)
                            Exit For
                        End If

                        ' Next Page.
                        sentPages = sentPages + 1
                        ' The page counter, the flash address and the file position advance
                        ' together by one page.
                        pageNo = pageNo + 1
                        startAddr = startAddr + FLASH_SIZE_PAGE

                        'for Cancel
                        If m_Abort Then
                            WriteLogList("Transmission canceled.", Color.Black)
                            ret2Sts = False
                            GoTo ERR_END
                        End If


                        ' Display Percentage.
                        intPercentage = CUInt(((progressCount + loopCount) * 100) / (cntMotBlocks * Blk_RATE + endBlkCntPc))
                        ' Moves the bar within the current block by the pages already sent.
                        ' loopCount counts pages before this one in the block.
                        Me.pBar.Value = intPercentage
                    Next
                    '
                    If ret2Sts Then
                        'normal end
                        progressCount = progressCount + loopCount
                        ' When the For finishes without Exit For, loopCount is left at 128 (one
                        ' past its last value), so a full block adds 128 to progressCount. A
                        ' block cut short at the end of the data adds only the pages it sent.
                        motBlocksSent = sentPages
                    End If
                End If

                ' Only a block that succeeded moves on to the next block number, which is the next
                ' higher address. After a failed page, blkNo stays the same and the next pass
                ' erases and rewrites that block.
                If ret2Sts Then
                    progressCount = progressCount + Blk_RATE
                    blkNo = blkNo - 1
                End If

                'for Cancel
                If (m_Abort) Then
                    WriteLogList("Transmission canceled.", Color.Black)
                    ret2Sts = False
                    GoTo ERR_END
                End If
                '
            Loop
            '
            ' Write Whole Data ok? 
            If ret2Sts Then
                ' Forces the bar to 100, since the rounded block weights may stop just short of
                ' it.
                intPercentage = 100
                Me.pBar.Value = intPercentage
                '
                ' CMD "EN,E,"
                strCmd = (CInt(TargetDataType)).ToString("D").PadLeft(1, "0"c)
                ' EN,E closes the write area. The device refuses by echoing the type digit
                ' followed by NAK.
                If SendCommand("EN,E," & strCmd, strResp) = False _
                Or CheckSum(strResp) = False _
                Or GetCmdData(strResp) = strCmd & Chr(&H15) Then
                    WriteLogList("Comm fail (ENE).", Color.Transparent)
                    ret2Sts = False
                Else
                    WriteLogList("Transmission complete.", Color.Green)
                    ' Clears the old device readings. compareVP then sees empty fields, and Start
                    ' stays disabled until the port is selected again.
                    Me.txtModel.Text = ""
                    Me.txtSerialNo.Text = ""
                    Me.txtPnoNow.Text = ""
                    Me.txtSumNow.Text = ""
                    Me.btnStart.Enabled = False
                    compareVP()
                    ' Lets the scanner probe ports again while the device restarts.
                    m_EnableComCheck = True
                    MsgBox("Please restart SDM-3R.", MsgBoxStyle.Information, "SDM-3R Firmware Updater")
                End If
            End If
        Catch ex As Exception
            ' Covers port errors and a non-numeric VP reply alike. Either one ends the transfer as
            ' failed.
            WriteLogList("Comm fail (" & ex.Message & ").", Color.Transparent)
            ret2Sts = False
        Finally

            ' Runs on every exit from the Try, including the GoTo to ERR_END.
            SerialPort1.Close()
            Me.pBar.Value = 0

        End Try

        Return ret2Sts

ERR_END:
        ' Reached only by an abort. fwUpErr is never changed, so an aborted transfer returns
        ' False.
        Return fwUpErr

    End Function

    ''' <summary>
    ''' Sends the EL,W write and then the EL,R read-back, and compares readLen bytes of the reply
    ''' with binData. A failed send, a bad sum, a NAK or a mismatch retries the whole pair, up to
    ''' MAX_RETRY_CNT attempts. strErr holds the reason for the last failure.
    ''' </summary>
    Private Function WriteWithVerify(ByVal strCmd1 As String, ByVal strCmd2 As String, _
                                     ByVal strAddr As String, ByVal readLen As Integer, ByVal page As Integer, ByRef binData As Byte(), ByRef strErr As String) As Boolean

        Dim strResp As String = ""
        Dim i As Integer
        Dim i2 As Integer
        Dim ret As Boolean
        Dim valData As Double



        strErr = ""

        For i = 1 To MAX_RETRY_CNT
            ret = True
            ' The condition is never true, so this is a one-pass block. Any failed check can leave
            ' it with Exit Do and skip the rest.
            Do Until 1 = 2
                '----- Write Data -----
                '
                If SendCommand(strCmd1, strResp) = False Then
                    strErr = "Comm fail (ELW)."
                    ret = False
                    Exit Do
                End If
                If CheckSum(strResp) = False Then
                    strErr = "Comm fail (sum)."
                    ret = False
                    Exit Do
                End If
                ' A refusal echoes the four-digit page and a comma, followed by NAK.
                If GetCmdData(strResp) = strAddr & "," & Chr(&H15) Then
                    strErr = "Comm fail (ELW3)."
                    ret = False
                    Exit Do
                End If
                '
                '----- Verify Data -----
                '
                If SendCommand(strCmd2, strResp) = False _
                Or CheckSum(strResp) = False _
                Or GetCmdData(strResp) = strAddr & "," & Chr(&H15) Then
                    strErr = "Comm fail (ELR2)."
                    ret = False
                    Exit Do
                End If
                '
                '
                For i2 = 0 To readLen - 1
                    ' The data starts at index 15 of the reply: STX (1), "0000" (4), "EL,R," (5),
                    ' the page number (4) and a comma (1). Byte i2 is then the two hex digits at
                    ' 15 + 2·i2.
                    valData = Val("&H" & strResp.Substring(15 + i2 * 2, 2))
                    If valData <> binData(i2) Then
                        strErr = "Verify fail."
                        ret = False
                        Exit Do
                    End If
                Next
                Exit Do
            Loop

            ' One clean write-and-verify ends the attempts. Otherwise the next attempt resends the
            ' same frames.
            If ret Then
                Exit For
            End If
            '
        Next
        WriteWithVerify = ret
    End Function

    Private Sub cmbCOM_DropDown(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbCOM.DropDown
        Dim key As String

        ' In auto-detect mode the list belongs to the scanner and is left as it is.
        If chkAutoDetect.Checked Then
            Exit Sub
        End If

        ' In manual mode every system serial port is offered, refreshed each time the list opens.
        ' The scanner later removes any entry the machine no longer has.
        cmbCOM.Items.Clear()
        For Each key In System.IO.Ports.SerialPort.GetPortNames
            cmbCOM.Items.Add(key)
        Next

    End Sub

#End Region


    Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowse.Click
        Try
            Dim OpenFileDialog As New OpenFileDialog
            OpenFileDialog.Filter = "Target Data Files (*.mot)|*.mot"
            OpenFileDialog.FilterIndex = 1
            Try
                ' GetDirectoryName throws on malformed text, so the dialog then opens in its
                ' default folder.
                OpenFileDialog.InitialDirectory = System.IO.Path.GetDirectoryName(txtFilePath.Text)
            Catch ex As Exception
                OpenFileDialog.InitialDirectory = ""
            End Try
            OpenFileDialog.FileName = System.IO.Path.GetFileName(txtFilePath.Text)
            If OpenFileDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
                txtFilePath.Text = OpenFileDialog.FileName
                ' Setting Text from code does not raise Validated, so the handler is called
                ' directly to read the P.No. and sum of the new file.
                txtFilePath_Validated(sender, e)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "SDM-3R Firmware Updater", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first five characters of the last "_"-separated part of fname that starts with
    ''' exactly five digits, or "" when no part does. "A_12345_B.mot" and "A_12345.mot" both give
    ''' "12345".
    ''' </summary>
    Private Function GetPnoInFileName(ByVal fname As String) As String
        Dim i As Integer
        Dim j As Integer
        Dim fnamePno As String = ""
        Dim intPos As Integer
        Dim aryFname As System.Array

        ' Check P No. in File Name
        aryFname = Split(fname, "_")
        For i = 0 To aryFname.Length - 1
            ' Counts leading digits: j stops at the first non-digit, or ends at length + 1 when
            ' the whole part is digits.
            For j = 1 To aryFname(i).ToString.Length
                intPos = InStr("0123456789", Mid(aryFname(i), j, 1))
                If intPos = 0 Then
                    Exit For
                End If
            Next

            ' Check OK?
            If j = 6 Then
                fnamePno = Mid(aryFname(i), 1, 5)
            End If
        Next

        Return fnamePno
    End Function
#Region "Button Click Event"

    Private Sub btnTransmitSdm3rDataToSdm3r_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStart.Click
        TransmitToSdm3r()
    End Sub

#End Region

#Region "ComboBox Delegate"

    Private Sub cmbCOM_Add(ByVal pt As String)
        ' Called from the scanner thread, so the change is marshalled to the form's thread. Invoke
        ' waits for it.
        If Me.InvokeRequired Then
            Me.Invoke(New DelegateStr(AddressOf cmbCOM_Add_), pt)
        Else
            cmbCOM_Add_(pt)
        End If
    End Sub

    Private Sub cmbCOM_Add_(ByVal pt As String)
        cmbCOM.Items.Add(pt)

        ' The first port found is selected automatically. That raises SelectedIndexChanged, which
        ' queries the device.
        If cmbCOM.Items.Count = 1 Then
            cmbCOM.SelectedIndex = 0
        End If
    End Sub

    Private Sub cmbCOM_Remove(ByVal idx As Integer)
        If Me.InvokeRequired Then
            Me.Invoke(New DelegateInt(AddressOf cmbCOM_Remove_), idx)
        Else
            cmbCOM_Remove_(idx)
        End If
    End Sub

    Private Sub cmbCOM_Remove_(ByVal idx As Integer)
        ' Called after the scanner found the port gone.
        cmbCOM.Items.RemoveAt(idx)

        ' Called directly, so the info fields are refreshed or cleared for whatever selection is
        ' left after the removal.
        cmbCOM_SelectedIndexChanged(New Object, New System.EventArgs)
    End Sub

    Private Sub cmbCOM_Clear()
        If Me.InvokeRequired Then
            Me.Invoke(New DelegateNone(AddressOf cmbCOM_Clear_))
        Else
            cmbCOM_Clear_()
        End If
    End Sub

    Private Sub cmbCOM_Clear_()
        cmbCOM.Items.Clear()
    End Sub
#End Region

    ''' <summary>
    ''' Writes every message with a time stamp to a per-day log file, SDM3R_Upd_yyyyMMdd.log, in
    ''' m_ApplicationStartupPath. The colour decides what appears on screen: Transparent means log
    ''' file only, except that the first "Comm fail" in a row shows one red "Communication failure."
    ''' line.
    ''' </summary>
    Private Sub WriteLogList(ByVal logText As String, ByVal col As Color)
        Dim fStream As System.IO.FileStream
        Dim path As String
        Dim sWriter As System.IO.StreamWriter

        Select Case col.Name
            Case System.Drawing.Color.Transparent.Name
                If InStr(logText, "Comm fail") Then
                    If m_CommFlag = False Then
                        ' BeginInvoke queues the update on the form's thread without waiting, so
                        ' the scanner thread and the write loop do not block on the UI.
                        Me.BeginInvoke(New DelegateStr2(AddressOf WriteLogList_), "Communication failure.", Color.Red)
                    End If
                    m_CommFlag = True
                Else
                    m_CommFlag = False
                End If
            Case Else
                Me.BeginInvoke(New DelegateStr2(AddressOf WriteLogList_), logText, col)
                m_CommFlag = False
        End Select

        path = m_ApplicationStartupPath & "\" & COMMON_FILE_NAME & "_" & _
            Format$(Now, "s").Substring(0, 10).Replace("-", "") & ".log"

        ' Open for append.
        fStream = New System.IO.FileStream(path, IO.FileMode.Append)
        ' Every call opens, appends and closes the file, so a crash loses at most the message
        ' being written.
        sWriter = New System.IO.StreamWriter(fStream, System.Text.Encoding.Default)

        ' Write Log.
        sWriter.WriteLine(Format$(Now, "HH:mm:ss ") & logText)
        sWriter.Close()
    End Sub

    Private Sub WriteLogList_(ByVal logText As String, ByVal logColor As Color)
        Dim strData As String

        Try
            Me.rxtLog.SuspendLayout()
            rxtLog.Focus()
            ' The warning gets blanks in place of the time stamp that other lines carry.
            If logText = "Don't turn off the SDM-3R" Then
                strData = Format$(Now, "            ") & logText & vbCrLf
            Else
                strData = Format$(Now, "HH:mm:ss ") & logText & vbCrLf
            End If

            Me.rxtLog.SelectionColor = logColor

            ' Inserts at the caret. The Focus call above makes rxtLog the active control while the
            ' text is added.
            rxtLog.SelectedText = rxtLog.SelectedText & strData
            Me.rxtLog.ResumeLayout()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub cmbCOM_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbCOM.SelectedIndexChanged
        Dim strResp As String = ""
        Dim retSts As Boolean
        Dim ws() As String

        Try
            ' Deselection, for example after the selected port was removed, clears the device
            ' fields and lets the scanner probe again.
            If cmbCOM.SelectedIndex = -1 Then    'deselected
                Me.txtModel.Text = ""
                Me.txtSerialNo.Text = ""
                Me.txtPnoNow.Text = ""
                Me.txtPnoNow.BackColor = txtSerialNo.BackColor
                Me.txtSumNow.Text = ""
                Me.txtSumNow.BackColor = txtSerialNo.BackColor
                Me.btnStart.Enabled = False
                SerialPort1.Close()
                m_EnableComCheck = True
                Exit Sub
            End If
        Catch ex As Exception
        End Try


        WriteLogList("Select " & cmbCOM.Text, Color.Transparent)

        Me.Cursor = Cursors.WaitCursor

        Try
            SerialPort1.PortName = cmbCOM.Text
            ' Opened only for the four queries. The Finally closes it again, so the scanner and
            ' the transfer can open the port later.
            SerialPort1.Open()
            '
            '---------------------

            'FWで、ERRを返すミスがあるので、判断をコメント
            'VS RC,I,コマンドの戻りデータで判断
            '----- Check Read Data -----
            retSts = SendCommand("RC,R,", strResp)
            ' A failed send leaves strResp empty, which CheckSum rejects, so the return value of
            ' SendCommand is not needed here.
            If CheckSum(strResp) = False _
            Or GetCmdData(strResp) = Chr(&H15) Then
                WriteLogList("Comm fail (RCR).", Color.Transparent)
            Else
                ' The model is the first comma field of the RC,R data.
                ws = Split(GetCmdData(strResp), ",")
                Me.txtModel.Text = ws(0)
            End If

            'IN
            retSts = SendCommand("IN,R,", strResp)
            If CheckSum(strResp) = False _
            Or GetCmdData(strResp) = Chr(&H15) Then
                WriteLogList("Comm fail (INR).", Color.Transparent)
            Else
                Me.txtSerialNo.Text = GetCmdData(strResp)
            End If

            '----- VP Read -----
            retSts = SendCommand("VP,R,", strResp)
            If CheckSum(strResp) = False _
            Or GetCmdData(strResp) = Chr(&H15) Then
                WriteLogList("Comm fail (VPR).", Color.Transparent)
            Else
                ' VP is shown as the current P.No. and compared with the P.No. taken from the file
                ' name.
                Me.txtPnoNow.Text = GetCmdData(strResp)
            End If

            '----- VS Read -----
            retSts = SendCommand("VS,R,", strResp)
            If CheckSum(strResp) = False _
            Or GetCmdData(strResp) = Chr(&H15) Then
                WriteLogList("Comm fail (VSR).", Color.Transparent)
            Else
                ' VS is the current sum, compared with the sum computed by CheckSum.exe.
                Me.txtSumNow.Text = GetCmdData(strResp)
            End If
            compareVP()

            ' Probing stops only when all four answers arrived. A partial read leaves the scanner
            ' free to retry.
            If Me.txtModel.Text <> "" AndAlso _
                Me.txtPnoNow.Text <> "" AndAlso _
                Me.txtSumNow.Text <> "" AndAlso _
                Me.txtSerialNo.Text <> "" Then
                m_EnableComCheck = False
            Else
                m_EnableComCheck = True
            End If
        Catch ex As Exception
        Finally
            SerialPort1.Close()
            Me.Refresh()
        End Try

        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Colours each current value green when it equals the expected value and pink when it differs.
    ''' Because the sum comparison sets btnStart.Enabled after the P.No. comparison, the sum result
    ''' alone decides whether Start is enabled.
    ''' </summary>
    Private Sub compareVP()

        If Me.txtPnoNew.Text = "" Or Me.txtPnoNow.Text = "" Then
            Me.txtPnoNow.BackColor = txtSerialNo.BackColor
            Me.btnStart.Enabled = False
        Else
            If Me.txtPnoNow.Text <> Me.txtPnoNew.Text Then
                Me.txtPnoNow.BackColor = Color.Pink
                Me.btnStart.Enabled = True
            Else
                Me.txtPnoNow.BackColor = Color.LightGreen
                Me.btnStart.Enabled = False
            End If
        End If

        If Me.txtSumNow.Text = "" Or Me.txtSumNew.Text = "" Then
            Me.txtSumNow.BackColor = txtSerialNo.BackColor
            Me.btnStart.Enabled = False
        Else
            If Me.txtSumNow.Text <> Me.txtSumNew.Text Then
                Me.txtSumNow.BackColor = Color.Pink
                Me.btnStart.Enabled = True
            Else
                Me.txtSumNow.BackColor = Color.LightGreen
                Me.btnStart.Enabled = False
            End If
        End If

    End Sub

    Private Sub chkAutoDetect_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAutoDetect.CheckedChanged

        ' Auto mode empties the list and hands it to the scanner. Manual mode leaves the entries
        ' as they are until the next drop-down.
        If Me.chkAutoDetect.Checked = True Then
            cmbCOM.Enabled = False
            cmbCOM.Items.Clear()
            m_EnableComCheck = True
            ' Skips logging while the form is still being built, when setting the checked state
            ' raises this event.
            If Me.Created Then
                WriteLogList("AutoDetect Checked", Color.Transparent)
            End If
        Else
            cmbCOM.Enabled = True
            If Me.Created Then
                WriteLogList("AutoDetect Unchecked", Color.Transparent)
            End If
        End If

    End Sub

    Private Sub btnAbort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAbort.Click
        If MsgBox("Sure ?", MsgBoxStyle.OkCancel, "SDM-3R Firmware Updater") = MsgBoxResult.Ok Then
            ' Only sets the flag. CommSdm3R sees it after the current page or block finishes.
            m_Abort = True
        End If
    End Sub

    Private Sub txtPnoNew_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPnoNew.Validated
        WriteLogList("Terget PNo. Edited", Color.Transparent)
        compareVP()
    End Sub

    Private Sub txtSumNew_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSumNew.Validated
        WriteLogList("Terget SUM Edited", Color.Transparent)
        compareVP()
    End Sub


    Private Sub txtFilePath_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtFilePath.Validated

        ' File Exist?
        If Me.txtFilePath.Text = "" Then
            Return
        End If
        If System.IO.File.Exists(txtFilePath.Text) = False Then
            Me.txtPnoNew.Text = ""
            Me.txtSumNew.Text = ""
            compareVP()
            Exit Sub
        End If

        ' The name after the last backslash. InStrRev returns 0 when there is none, and the whole
        ' text is then used.
        Dim fname As String = Mid(txtFilePath.Text, InStrRev(Me.txtFilePath.Text, "\") + 1)
        Dim fnamePno As String

        WriteLogList(fname & " selected.", Color.Black)

        fnamePno = GetPnoInFileName(fname)

        If fnamePno <> "" Then
            Me.txtPnoNew.Text = fnamePno
            Try
                ' Deletes any old sum.txt so that a stale result cannot be read if CheckSum.exe
                ' fails to write a new one.
                System.IO.File.Delete(m_ApplicationStartupPath & "\sum.txt")

                Dim psi As New System.Diagnostics.ProcessStartInfo()
                psi.FileName = System.Windows.Forms.Application.StartupPath & "\CheckSum.exe"
                ' Arguments are the quoted image path, the fixed value 400000 and the quoted
                ' output path.
                psi.Arguments = """" & txtFilePath.Text & """ 400000 """ & m_ApplicationStartupPath & "\sum.txt"""
                psi.CreateNoWindow = True
                psi.UseShellExecute = False

                Dim p As System.Diagnostics.Process = System.Diagnostics.Process.Start(psi)
                ' Blocks the UI thread until CheckSum.exe exits, so the file is complete before it
                ' is read.
                p.WaitForExit()

                Dim sr As New System.IO.StreamReader(m_ApplicationStartupPath & "\sum.txt", System.Text.Encoding.Default)
                Dim ret As String = ""

                sr.ReadLine()
                sr.ReadLine()
                ' Only the third line of sum.txt is used. Characters 2 to 5 of it become the
                ' expected sum.
                ret = sr.ReadLine()
                sr.Close()
                Me.txtSumNew.Text = Mid(ret, 2, 4)
                compareVP()
                System.IO.File.Delete(m_ApplicationStartupPath & "\sum.txt")
            Catch ex As Exception
                ' A missing CheckSum.exe or sum.txt ends up here. The P.No. stays set but the
                ' expected sum is not updated.
                MsgBox(ex.Message, MsgBoxStyle.OkOnly, "SDM-3R Firmware Updater")
            End Try

        Else
            ' Without a P.No. in the name, both expected values are cleared, and compareVP
            ' disables Start.
            Me.txtPnoNew.Text = ""
            Me.txtSumNew.Text = ""
            compareVP()
        End If

    End Sub

End Class
