' Stand-in for the obfuscated string table: each member returns its own name, not the hidden text.
' No text is decoded here; callers that need a real value (a form name, a font, a mode key)
' behave differently with these names.
Namespace Global.c
    Public Module fl
        Public Function caj() As String
            Return NameOf(caj)
        End Function

        Public Function cao() As String
            Return NameOf(cao)
        End Function

        Public Function cdw() As String
            Return NameOf(cdw)
        End Function

        Public Function cdx() As String
            Return NameOf(cdx)
        End Function

        Public Function cex() As String
            Return NameOf(cex)
        End Function

        Public Function cey() As String
            Return NameOf(cey)
        End Function

        Public Function cez() As String
            Return NameOf(cez)
        End Function

        Public Function chg() As String
            Return NameOf(chg)
        End Function

        Public Function chh() As String
            Return NameOf(chh)
        End Function

        Public Function chi() As String
            Return NameOf(chi)
        End Function

        Public Function chj() As String
            Return NameOf(chj)
        End Function

        Public Function chk() As String
            Return NameOf(chk)
        End Function

        Public Function chl() As String
            Return NameOf(chl)
        End Function

        Public Function chm() As String
            Return NameOf(chm)
        End Function

        Public Function chn() As String
            Return NameOf(chn)
        End Function

        Public Function cho() As String
            Return NameOf(cho)
        End Function

        Public Function chp() As String
            Return NameOf(chp)
        End Function

        Public Function chq() As String
            Return NameOf(chq)
        End Function

        Public Function chr() As String
            Return NameOf(chr)
        End Function

        Public Function chs() As String
            Return NameOf(chs)
        End Function

        Public Function cht() As String
            Return NameOf(cht)
        End Function

        Public Function cil() As String
            Return NameOf(cil)
        End Function

        Public Function cqf() As String
            Return NameOf(cqf)
        End Function

        Public Function cqg() As String
            Return NameOf(cqg)
        End Function

        Public Function cxo() As String
            Return NameOf(cxo)
        End Function

        Public Function cxp() As String
            Return NameOf(cxp)
        End Function

        Public Function cxq() As String
            Return NameOf(cxq)
        End Function

        Public Function cxr() As String
            Return NameOf(cxr)
        End Function

        Public Function cxs() As String
            Return NameOf(cxs)
        End Function

        Public Function cxt() As String
            Return NameOf(cxt)
        End Function

        Public Function cxu() As String
            Return NameOf(cxu)
        End Function
    End Module
End Namespace
