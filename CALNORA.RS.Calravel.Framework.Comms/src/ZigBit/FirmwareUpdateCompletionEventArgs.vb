Namespace ZigBit

    ''' <summary>
    ''' Event arguments that report how a firmware update ended, tagged with the fixed name
    ''' "FirmwareUpdateCompletionEvent" for the base class.
    ''' </summary>
    Public Class FirmwareUpdateCompletionEventArgs
        Inherits ZigBitEventArgs

        Public Sub New(ByVal eCompletionStatus As FirmwareUpdateCompletion)
            ' Chains to the parameterless constructor so the base name and eUNKNOWN default are
            ' set in one place; the given status then overwrites that default.
            MyClass.New()
            Me.CompletionStatus = eCompletionStatus
        End Sub

        Public Sub New()
            MyBase.New("FirmwareUpdateCompletionEvent")
            ' The status stays eUNKNOWN until a value is set. The setter accepts any value without
            ' checks.
            m_eCompletionStatus = FirmwareUpdateCompletion.eUNKNOWN
        End Sub

        Public Property CompletionStatus() As FirmwareUpdateCompletion
            Get
                Return m_eCompletionStatus
            End Get
            Set(ByVal value As FirmwareUpdateCompletion)
                m_eCompletionStatus = value
            End Set
        End Property

        Private m_eCompletionStatus As FirmwareUpdateCompletion

    End Class

End Namespace
