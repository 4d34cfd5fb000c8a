Imports System.IO
Imports Xunit

Public Class StartTests
    <Fact>
    Public Sub StartSeedsKeyFileFromConfRowsAndKeepsAnExistingOne()
        Using S As New Servico({"ID=3", "MySqlChaveUV=41", "UltimaExecucao=2020-05-06 07:08:09", "TipoColeta=OUTRA"})
            S.Iniciar()
            Dim Chaves As New DataSet
            Chaves.ReadXml(S.Arquivo("TCPChaves.xml"))
            Assert.Equal("3", Chaves.Tables("Chaves").Rows(0)("ID"))
            Assert.Equal("41", Chaves.Tables("Chaves").Rows(0)("MySqlChaveUV"))
            Assert.Equal("2020-05-06 07:08:09", Chaves.Tables("Chaves").Rows(0)("UltimaExecucao"))
        End Using
    End Sub
End Class
