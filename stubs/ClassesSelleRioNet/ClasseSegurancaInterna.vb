' Stand-in for the maker's library ClassesSelleRioNet (licence reader and file lock), which cannot be had here.
' The licence reader always refuses: this stand-in can verify no licence, and nothing passes it.
Imports System.IO

Namespace ClassesSelleRioNet

    Public Class ClasseSegurancaInterna

        Public ArquivoLicenca As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Live.lic")

        ''' <summary>"" when there is no licence file; otherwise an "Erro" text, since no licence can be verified here.</summary>
        Public Function VerificaSeguranca() As String
            If Not System.IO.File.Exists(ArquivoLicenca) Then Return ""
            Return "Erro: a licença " & ArquivoLicenca & " não pode ser verificada !"
        End Function

    End Class

    Namespace Util

        Public Class File

            Private Shared Travas As New List(Of FileStream)

            ''' <summary>Locks the file for the life of the process; False when another process holds it.</summary>
            Public Shared Function tranca(ByVal Arquivo As String) As Boolean
                Dim fs As FileStream = Nothing
                Try
                    fs = New FileStream(Arquivo, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
                    fs.Lock(0, 1)
                    Travas.Add(fs)
                    Return True
                Catch ex As Exception
                    If fs IsNot Nothing Then fs.Dispose()
                    Return False
                End Try
            End Function

        End Class

    End Namespace

End Namespace
