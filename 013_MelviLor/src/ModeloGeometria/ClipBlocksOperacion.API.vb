' Exposes two block operations on OperacionGeom, each passing the project, a ClipBlocksPolicy and
' a block index to the matching PolicyCommands attempt and returning its Boolean result.
Imports GarmeRen

Namespace ModeloGeometria
Partial Public Class OperacionGeom

#Region "API de bloques"

    ''' <inheritdoc cref="Clipping.ClipBlocksCommand"/>
    Public Function ClipBlocks(
        policy As ClipBlocksPolicy,
        block As Integer) As Boolean

        ClipBlocks = PolicyCommands.ClipBlocksAttempt(m_Proyecto, policy, block)

    End Function

    ''' <inheritdoc cref="Clipping.CopyAndBalanceBlocksCommand"/>   
    Public Function CopyAndBalanceBlocks(
        policy As ClipBlocksPolicy,
        block As Integer) As Boolean

        CopyAndBalanceBlocks = PolicyCommands.CopyAndBalanceBlocksAttempt(m_Proyecto, policy, block)

    End Function

#End Region

End Class
End Namespace
