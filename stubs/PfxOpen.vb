' Stand-in for JavaScience.PfxOpen, a third-party class that CifradorAsimetrico and
' CifradorMensaje only construct. No member of it is called, so it has none.
Namespace JavaScience

    Public Class PfxOpen
    End Class

End Namespace
