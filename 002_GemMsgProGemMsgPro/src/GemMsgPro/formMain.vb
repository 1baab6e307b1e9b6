' Declares formMain as a Friend class with no members in the GemMsgPro namespace.
Imports GemMsgPro.GemMsgPro
Namespace Global.GemMsgPro
Friend Class formMain

End Class
End Namespace
