' Defines the ZigBit event argument types: a base class holding an event name, and subclasses for
' received data, signal quality and version reports. Each subclass builds its name in its
' constructor, and some embed the node address in hex. Each exposes the values it was given as
' read-only properties that are set once at construction.
Namespace ZigBit

    Public Class ZigBitEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' The name is stored as given, with no check for Nothing or an empty string.
        ''' </summary>
        Public Sub New(ByVal strName As String)
            m_strEventName = strName
        End Sub

        Public ReadOnly Property EventName() As String
            Get
                Return m_strEventName
            End Get
        End Property

        Private m_strEventName As String

    End Class

    Public Class DataEventArgs
        Inherits ZigBitEventArgs

        Public Sub New(ByVal nSrcAddr As Integer, ByVal strData As String)
            ' The address is shown as at least four uppercase hex digits, so 26 gives "Data
            ' Received 001A". The invariant culture keeps the text the same on every machine.
            MyBase.New(String.Format(System.Globalization.CultureInfo.InvariantCulture, "Data Received {0:X4}", nSrcAddr))
            m_nSrcAddr = nSrcAddr
            m_strData = strData
        End Sub

        Public ReadOnly Property SrcAddr() As Integer
            Get
                Return m_nSrcAddr
            End Get
        End Property

        Public ReadOnly Property Data() As String
            Get
                Return m_strData
            End Get
        End Property

        Private m_nSrcAddr As Integer
        Private m_strData As String

    End Class

    Public Class SignalQualityEventArgs
        Inherits ZigBitEventArgs

        Public Sub New(ByVal nNodeAddr As Integer, ByVal nLqi As Integer, ByVal nRssi As Integer)
            ' Unlike DataEventArgs, this hex format has no minimum width, so node 26 gives "Signal
            ' Quality 1A".
            MyBase.New(String.Format(System.Globalization.CultureInfo.InvariantCulture, "Signal Quality {0:X}", nNodeAddr))
            m_nNodeAddr = nNodeAddr
            m_nLqi = nLqi
            m_nRssi = nRssi
        End Sub

        Public ReadOnly Property NodeAddr() As Integer
            Get
                Return m_nNodeAddr
            End Get
        End Property

        Public ReadOnly Property LQI() As Integer
            Get
                Return m_nLqi
            End Get
        End Property

        Public ReadOnly Property RSSI() As Integer
            Get
                Return m_nRssi
            End Get
        End Property

        Private m_nNodeAddr As Integer
        Private m_nLqi As Integer
        Private m_nRssi As Integer

    End Class

    Public Class VersionEventArgs
        Inherits ZigBitEventArgs

        Public Sub New(ByVal strBitCloudVer As String, ByVal strSerialNetVer As String)
            ' The name is fixed, so the two version strings are available only through the
            ' properties.
            MyBase.New("VersionEvent")
            m_strBitCloudVer = strBitCloudVer
            m_strSerialNetVer = strSerialNetVer
        End Sub

        Public ReadOnly Property BitCloudVersion() As String
            Get
                Return m_strBitCloudVer
            End Get
        End Property

        Public ReadOnly Property SerialNetVersion() As String
            Get
                Return m_strSerialNetVer
            End Get
        End Property

        Private m_strBitCloudVer As String
        Private m_strSerialNetVer As String

    End Class

End Namespace
