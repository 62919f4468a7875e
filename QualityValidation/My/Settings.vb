Option Strict On
Option Explicit On

Namespace My

    Partial Friend NotInheritable Class MySettings

        ''' <summary>
        ''' Every setting is set to its value before the settings are written: Mono's settings
        ''' provider writes a setting that was only read as an empty value.
        ''' </summary>
        Public Overrides Sub Save()
            For Each Setting As Global.System.Configuration.SettingsProperty In Properties
                Me(Setting.Name) = Me(Setting.Name)
            Next
            MyBase.Save()
        End Sub

        ''' <summary>
        ''' The password that opens the options.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("admin")>
        Public Property OptionsPassword() As String
            Get
                Return CType(Me("OptionsPassword"), String)
            End Get
            Set(ByVal value As String)
                Me("OptionsPassword") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property UsePrinter() As Boolean
            Get
                Return CType(Me("UsePrinter"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("UsePrinter") = value
            End Set
        End Property

        ''' <summary>
        ''' The COM port of the reader, used at start.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("COM1")>
        Public Property ComPort() As String
            Get
                Return CType(Me("ComPort"), String)
            End Get
            Set(ByVal value As String)
                Me("ComPort") = value
            End Set
        End Property

        ''' <summary>
        ''' The reader chosen in the options: a COM port, or the serial number of an FTDI USB reader.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("COM1")>
        Public Property CurrentReader() As String
            Get
                Return CType(Me("CurrentReader"), String)
            End Get
            Set(ByVal value As String)
                Me("CurrentReader") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("Ant1")>
        Public Property Antennas() As Global.RenleTro.RFID.ThingMagic.Antennas
            Get
                Return CType(Me("Antennas"), Global.RenleTro.RFID.ThingMagic.Antennas)
            End Get
            Set(ByVal value As Global.RenleTro.RFID.ThingMagic.Antennas)
                Me("Antennas") = value
            End Set
        End Property

        ''' <summary>
        ''' The read power of the reader in dBm (RG900_TxPower_dBm).
        ''' </summary>
        Public Property ReaderPower() As Double
            Get
                Return RG900_TxPower_dBm
            End Get
            Set(ByVal value As Double)
                RG900_TxPower_dBm = value
            End Set
        End Property

        ''' <summary>
        ''' The window position (Location).
        ''' </summary>
        Public Property WindowPosition() As Global.System.Drawing.Point
            Get
                Return Location
            End Get
            Set(ByVal value As Global.System.Drawing.Point)
                Location = value
            End Set
        End Property

        ''' <summary>
        ''' Settings of an earlier version are still to be taken over (Not SettingsUpgraded).
        ''' </summary>
        Public Property UpgradeRequired() As Boolean
            Get
                Return Not SettingsUpgraded
            End Get
            Set(ByVal value As Boolean)
                SettingsUpgraded = Not value
            End Set
        End Property

    End Class

End Namespace
