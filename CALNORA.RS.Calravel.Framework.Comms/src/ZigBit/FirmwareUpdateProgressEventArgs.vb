' Carries a firmware update progress percentage as a ZigBit event named
' "FirmwareUpdateProgressEvent".
Imports CALNORA.RS.Calravel.Framework.Utilities

Namespace ZigBit

    Public Class FirmwareUpdateProgressEventArgs
        Inherits ZigBitEventArgs

        Public Sub New(ByVal nProgress As Integer)
            ' Chaining to the parameterless constructor sets the event name and a starting value
            ' of 0 before the setter checks nProgress.
            MyClass.New()
            Me.Progress = nProgress
        End Sub

        Public Sub New()
            MyBase.New("FirmwareUpdateProgressEvent")
            m_nProgress = 0
        End Sub

        Public Property Progress() As Integer
            Get
                Return m_nProgress
            End Get
            Set(ByVal value As Integer)
                ' Values outside 0 to 100 are logged and dropped, leaving the previous value, so
                ' New(150) yields a Progress of 0.
                If (value < 0 OrElse value > 100) Then
                    Log.Instance.Err("{0}: Invalid progress percentage {1}", Me.GetType, value)
                Else
                    m_nProgress = value
                End If
            End Set
        End Property

        Private m_nProgress As Integer

    End Class

End Namespace
