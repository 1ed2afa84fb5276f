' Stand-in for the maker's library SegurancaSelleRio, which cannot be had here.
Namespace SegurancaSelleRio

    Public Class ClasseCriptografia

        ''' <summary>This machine's name, in place of the disk serial.</summary>
        Public Function RetornaSerialHD() As String
            Return Environment.MachineName
        End Function

    End Class

End Namespace
