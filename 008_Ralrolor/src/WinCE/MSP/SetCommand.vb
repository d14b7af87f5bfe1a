' Base for set commands: CMD2 gains the 0x80 flag whenever a payload is sent.
Namespace WinCE.MSP

    Friend MustInherit Class SetCommand
        Inherits Command

        Protected Overrides ReadOnly Property IsSetCommand As Boolean
            Get
                Return True
            End Get
        End Property

    End Class
End Namespace
