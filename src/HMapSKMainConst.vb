''' <summary>
''' Holds the block file names that the program uses through these constants.
''' </summary>
Public Class HMapSKMainConst
    Public Const HMapSKSK4 As String = "hmapslk_auto.blk"
    Public Const HMapSKFZG As String = "hmapslk_fzg.blk"
    Public Const HMapSKPKT As String = "hmapslk_deco.blk"
End Class
