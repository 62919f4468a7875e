Namespace RenleTro.RFID.ThingMagic

    ''' <summary>
    ''' Contains the Reader Information that's set inside of the unit's EEPROM.
    ''' </summary>
    Public Class ReaderInformation

        ''' <summary>
        ''' Unit's Hardware Version with Module Revision
        ''' </summary>
        ''' <remarks>
        ''' Bits 9:7 for Main Board, Bits 6:0 for Module
        ''' </remarks>
        Public HardwareVersion As UInt32

        ''' <summary>
        ''' Unit's compile time (Application)
        ''' </summary>
        Public ApplicationFWDate As String

        ''' <summary>
        ''' Unit's Premium FW Version
        ''' </summary>
        ''' <remarks>
        ''' Zeros if not installed
        ''' </remarks>
        Public ApplicationFWVersion As String

        ''' <summary>
        ''' Unit's Bootloader Version (even if premium)
        ''' </summary>
        Public BootloaderVersion As String

        ''' <summary>
        ''' Protocols supported by this unit
        ''' </summary>
        Public SupportedProtocols As UInt32

    End Class

End Namespace
