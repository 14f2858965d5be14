' Converts between a distance along an alignment and its "count+remainder" station text. The count
' is the number of whole station-index increments, and the remainder is the leftover distance
' written with three decimals. The four formataEstaca functions round the distance, take the whole
' count with pegaInteiro and zero-pad the remainder with verificaFormatacao; they read the
' increment from a profile's alignment or from an alignment, and otherwise build the same text.
' valorEstaca reverses that split. The module also holds shared key-reading objects, separator
' strings, a byte-buffer helper and getDiretorio for the folder part of a path.
Namespace C3DDLL
    Module Util
        Public Const MAX_STRING_LENGTH = 256

        Public oSentinelKey As New SentinelKey              'componente de leitura protecao
        Public oSentinelKeysLicenSe As New SentinelKeysLicense    'componente de leitura protecao
        Public oFeatureInfo As New SentinelKey.FeatureInfo

        Public separadorVirgula As String = ","
        Public separadorPonto As String = ","

        ''' <summary>
        ''' Declared with upper bound MAX_STRING_LENGTH, so it has 257 elements (0 to 256), enough
        ''' for the fixed 0-to-255 read in ConvertByteArrayToString.
        ''' </summary>
        Dim readStringValue(MAX_STRING_LENGTH) As Byte
        Dim stringLen As Integer = 48

        ''' <summary>
        ''' Reads exactly indexes 0 to 255, so the array passed in needs at least 256 elements. A
        ''' zero byte does not end the text: bytes after it are still turned into characters by Chr
        ''' and appended.
        ''' </summary>
        Private Function ConvertByteArrayToString(ByVal btText() As Byte) As String
            Dim i As Integer
            i = 0
            Dim strText As String
            For i = 0 To 255
                If btText(i) <> 0 Then
                    'IMPORTANTE: IGNORA O 0 DA STRING B1
                    strText = strText + Chr(btText(i))
                End If
            Next
            ConvertByteArrayToString = strText
        End Function

        Public Function ChecaHardLock() As String
            Return ""
        End Function

        Public Function formataEstacaExibeAlinhVertical(ByVal oProfile As Autodesk.AECC.Interop.Land.AeccProfile, ByVal formataValor As Double) As String
            ' Rounded to the label's three decimals first, so a remainder that rounds up to a whole
            ' increment advances the whole stations instead.
            formataValor = Math.Round(formataValor, 3)
            'acha o index increment
            Dim indexIncrement As Double = oProfile.Alignment.StationIndexIncrement
            'separa as partes front e back
            'inteiro estaca
            Dim parte1 As String
            'decimal estaca
            Dim parte2 As String
            Dim auxValor As String = CStr(formataValor)
            Dim tam As Integer = Len(auxValor)
            Dim i As Integer
            Dim leter As String
            Dim flag As Boolean
            Dim cont1 As Integer
            Dim cont2 As Integer

            For i = 0 To tam - 1
                leter = Mid(auxValor, i + 1, 1)

                If leter = DLLC3DDLLCommands.Ponto Then
                    flag = True
                End If

                If Not flag Then
                    cont1 = cont1 + 1
                End If

                If flag Then
                    cont2 = cont2 + 1
                End If

            Next

            ' Below one increment the count is "0" and the whole distance becomes the remainder:
            ' 14.5 with increment 20 gives "0+14.500" in a culture that uses a period.
            If formataValor >= indexIncrement Then
                Dim parte As Double = formataValor / indexIncrement
                ' Str writes a period as the decimal point and a leading space for non-negative
                ' values. pegaInteiro keeps what comes before the first Ponto, so when Ponto is a
                ' period, 1234.5 / 20 = 61.725 becomes " 61.725" and then 61. The fraction is
                ' dropped, not rounded.
                parte1 = CStr(pegaInteiro(Str(parte)))
            Else
                ' Assigning 0 to a String stores "0", which CDbl and Val read back as 0 in the
                ' remainder lines below.
                parte1 = 0
            End If

            Dim parte22 As Double
            parte22 = formataValor - CDbl(parte1) * indexIncrement

            ' A nonzero remainder is formatted with three decimals (1234.5 - 61 * 20 = 14.5 gives
            ' "14.500"). An exact multiple, such as 40 with increment 20, takes the other branch
            ' with a remainder of 0, so the text is "0.000" and the result is "2+0.000".
            If formataValor - CDbl(parte1) * indexIncrement <> 0 Then
                ' "#0.000" uses the current culture's separator.
                parte2 = Format(formataValor - Val(parte1) * indexIncrement, "#0.000")
            Else
                If parte22 < 1 Then
                    parte2 = Format(parte22, "#0.000")
                Else
                    parte2 = "0.000"
                End If
            End If

            ' Zero-pads the remainder so its integer part is one digit narrower than the
            ' increment's text; with increment 20 a remainder such as "14.500" is left unchanged.
            parte2 = verificaFormatacao(parte2, CStr(indexIncrement))


            'formata a string de exibicao para o usuario
            Return parte1 + "+" + parte2

        End Function

        ''' <summary>
        ''' Same steps as formataEstacaExibeAlinhVertical, except that the increment comes straight
        ''' from the given alignment instead of a profile's alignment.
        ''' </summary>
        Public Function formataEstacaExibeAlinhHorizontal(ByVal oAlignment As Autodesk.AECC.Interop.Land.AeccAlignment, ByVal formataValor As Double) As String
            formataValor = Math.Round(formataValor, 3)
            'acha o index increment
            Dim indexIncrement As Double = oAlignment.StationIndexIncrement
            'separa as partes front e back
            'inteiro estaca
            Dim parte1 As String
            'decimal estaca
            Dim parte2 As String
            Dim auxValor As String = CStr(formataValor)
            Dim tam As Integer = Len(auxValor)
            Dim i As Integer
            Dim leter As String
            Dim flag As Boolean
            Dim cont1 As Integer
            Dim cont2 As Integer

            For i = 0 To tam - 1
                leter = Mid(auxValor, i + 1, 1)

                If leter = DLLC3DDLLCommands.Ponto Then
                    flag = True
                End If

                If Not flag Then
                    cont1 = cont1 + 1
                End If

                If flag Then
                    cont2 = cont2 + 1
                End If

            Next

            If formataValor >= indexIncrement Then
                Dim parte As Double = formataValor / indexIncrement
                parte1 = CStr(pegaInteiro(Str(parte)))

            Else
                parte1 = 0
            End If

            Dim parte22 As Double
            parte22 = formataValor - CDbl(parte1) * indexIncrement

            If formataValor - CDbl(parte1) * indexIncrement <> 0 Then
                parte2 = Format(formataValor - Val(parte1) * indexIncrement, "#0.000")
            Else
                If parte22 < 1 Then
                    parte2 = Format(parte22, "#0.000")
                Else
                    parte2 = "0.000"
                End If
            End If

            parte2 = verificaFormatacao(parte2, CStr(indexIncrement))


            'formata a string de exibicao para o usuario
            Return parte1 + "+" + parte2

        End Function


        ''' <summary>
        ''' Produces the same text as formataEstacaExibeAlinhHorizontal for the same alignment and
        ''' distance.
        ''' </summary>
        Public Function formataEstacaExibeVerticalPorEstaca(ByVal oAlignment As Autodesk.AECC.Interop.Land.AeccAlignment, ByVal formataValor As Double) As String
            formataValor = Math.Round(formataValor, 3)
            'acha o index increment
            Dim indexIncrement As Double = oAlignment.StationIndexIncrement
            'separa as partes front e back
            'inteiro estaca
            Dim parte1 As String
            'decimal estaca
            Dim parte2 As String
            Dim auxValor As String = CStr(formataValor)
            Dim tam As Integer = Len(auxValor)
            Dim i As Integer
            Dim leter As String
            Dim flag As Boolean
            Dim cont1 As Integer
            Dim cont2 As Integer

            For i = 0 To tam - 1
                leter = Mid(auxValor, i + 1, 1)

                If leter = "." Then
                    flag = True
                End If

                If Not flag Then
                    cont1 = cont1 + 1
                End If

                If flag Then
                    cont2 = cont2 + 1
                End If

            Next

            If formataValor >= indexIncrement Then
                Dim parte As Double = formataValor / indexIncrement

                parte1 = CStr(pegaInteiro(Str(parte)))

            Else
                parte1 = 0
            End If

            Dim parte22 As Double
            parte22 = formataValor - CDbl(parte1) * indexIncrement

            If formataValor - CDbl(parte1) * indexIncrement <> 0 Then
                parte2 = Format(formataValor - Val(parte1) * indexIncrement, "#0.000")
            Else
                If parte22 < 1 Then
                    parte2 = Format(parte22, "#0.000")
                Else
                    parte2 = "0.000"
                End If
            End If

            parte2 = verificaFormatacao(parte2, CStr(indexIncrement))


            'formata a string de exibicao para o usuario
            Return parte1 + "+" + parte2

        End Function

        ''' <summary>
        ''' Produces the same text as formataEstacaExibeAlinhHorizontal and
        ''' formataEstacaExibeVerticalPorEstaca for the same alignment and distance.
        ''' </summary>
        Public Function formataEstacaExibeHorizontalPorEstaca(ByVal oAlignment As Autodesk.AECC.Interop.Land.AeccAlignment, ByVal formataValor As Double) As String
            formataValor = Math.Round(formataValor, 3)
            'acha o index increment
            Dim indexIncrement As Double = oAlignment.StationIndexIncrement
            'separa as partes front e back
            'inteiro estaca
            Dim parte1 As String
            'decimal estaca
            Dim parte2 As String
            Dim auxValor As String = CStr(formataValor)
            Dim tam As Integer = Len(auxValor)
            Dim i As Integer
            Dim leter As String
            Dim flag As Boolean
            Dim cont1 As Integer
            Dim cont2 As Integer

            For i = 0 To tam - 1
                leter = Mid(auxValor, i + 1, 1)

                If leter = "." Then
                    flag = True
                End If

                If Not flag Then
                    cont1 = cont1 + 1
                End If

                If flag Then
                    cont2 = cont2 + 1
                End If

            Next

            If formataValor >= indexIncrement Then
                Dim parte As Double = formataValor / indexIncrement
                parte1 = CStr(pegaInteiro(Str(parte)))

            Else
                parte1 = 0
            End If

            Dim parte22 As Double
            parte22 = formataValor - CDbl(parte1) * indexIncrement

            If formataValor - CDbl(parte1) * indexIncrement <> 0 Then
                parte2 = Format(formataValor - Val(parte1) * indexIncrement, "#0.000")
            Else
                If parte22 < 1 Then
                    parte2 = Format(parte22, "#0.000")
                Else
                    parte2 = "0.000"
                End If
            End If

            parte2 = verificaFormatacao(parte2, CStr(indexIncrement))


            'formata a string de exibicao para o usuario
            Return parte1 + "+" + parte2

        End Function

        ''' <summary>
        ''' Returns, through CLng, the characters before the first Ponto in the text; text with no
        ''' Ponto is converted whole. CLng accepts the leading space Str adds, so " 61" gives 61 and
        ''' "-3.5" gives -3 when Ponto is a period.
        ''' </summary>
        Public Function pegaInteiro(ByVal parte1 As String) As Long
            Dim tam As Integer = Len(parte1)
            Dim i As Integer
            Dim inteiro As String = ""

            Dim flagCopia As Boolean = False

            For i = 0 To tam - 1

                If Mid(parte1, i + 1, 1) <> DLLC3DDLLCommands.Ponto And Not flagCopia Then
                    inteiro = inteiro + Mid(parte1, i + 1, 1)
                End If

                If Mid(parte1, i + 1, 1) = DLLC3DDLLCommands.Ponto Then
                    flagCopia = True
                    ' Moving i past the end stops the loop at the first Ponto, so nothing after it
                    ' is copied.
                    i = tam
                End If


            Next

            ' Only a text of exactly one space returns 0 here. An empty text, or one starting with
            ' Ponto, leaves inteiro empty, and CLng of an empty string throws an
            ' InvalidCastException.
            If inteiro <> " " Then
                Return CLng(inteiro)
            Else
                Return 0
            End If

        End Function

        ''' <summary>
        ''' Counts the characters of parte2 before its first Ponto (all of them if there is none)
        ''' and compares that count with one less than the length of the increment's text. A shorter
        ''' integer part is left-padded with zeros; an equal or longer one is returned as is.
        ''' </summary>
        Public Function verificaFormatacao(ByVal parte2 As String, ByVal indexIncrement As String) As String
            Dim tamI As Integer = Len(indexIncrement)
            Dim tam2 As Integer = Len(parte2)
            Dim i As Integer
            Dim valor As Integer
            Dim cont As Integer
            Dim flag1 As Boolean

            For i = 0 To tam2 - 1
                If Mid(parte2, i + 1, 1) <> DLLC3DDLLCommands.Ponto And Not flag1 Then
                    valor = valor + 1
                End If
                If Mid(parte2, i + 1, 1) = DLLC3DDLLCommands.Ponto Then
                    flag1 = True
                    i = tam2
                End If


            Next

            If valor = tamI - 1 Then
                Return parte2
            End If

            ' With increment text "100" and parte2 "4.500", and Ponto a period: valor is 1 and
            ' tamI - 1 is 2, so one zero is added, giving "04.500".
            If (valor < tamI - 1) Then
                cont = tamI - 1 - valor
                For i = 0 To cont - 1
                    parte2 = "0" & parte2
                Next
                Return parte2
            End If


            If valor > tamI - 1 Then
                Return parte2
            End If

        End Function

        ''' <summary>
        ''' Reverses the station text. The part before "+" counts increments and the part after is
        ''' added as a distance, so with increment 20, "61+14.500" gives 61 * 20 + 14.5 = 1234.5,
        ''' returned as text.
        ''' </summary>
        Public Function valorEstaca(ByVal valor As String, ByVal oAlignment As Autodesk.AECC.Interop.Land.AeccAlignment) As String
            Dim auxValor As String = ""
            Dim auxValor2 As String = ""
            ' Removes the prefix that ListViewSubItem.ToString adds, so a list-view sub-item can
            ' be passed as is.
            valor = valor.Replace("ListViewSubItem: {", "")
            ' Stored as Integer, so a fractional increment is rounded (to even on a tie) before it
            ' multiplies the count.
            Dim indexIncrement As Integer = oAlignment.StationIndexIncrement
            Dim inicioParteDecimal As Integer
            Dim tam As Integer = Len(valor)
            Dim flag As Boolean = False
            Dim leter As String

            For i = 1 To tam

                leter = Mid(valor, i, 1)

                If leter = "+" Then

                    flag = True
                    inicioParteDecimal = i + 1

                    ' Moving i past tam ends the loop at the first "+", leaving inicioParteDecimal
                    ' on the character after it.
                    i = tam + 1

                Else
                    If Not flag And leter <> "+" Then
                        auxValor = auxValor + leter
                    End If

                End If

            Next

            ' Without a "+", auxValor2 stays empty, Val gives 0 and the whole text is read as a
            ' count, so "61" with increment 20 gives 1220.
            If flag Then
                ' The rest of the text after "+"; Val stops at a closing "}", so "61+14.500}" and
                ' "61+14.500" both yield 14.5.
                auxValor2 = Mid(valor, inicioParteDecimal)

            End If

            ' Val reads only "." as the decimal point, so a remainder formatted with a decimal comma
            ' ("14,500") is read with the comma as the point.
            Dim resultado As Double = Val(auxValor) * indexIncrement + Val(auxValor2.Replace(",", "."))

            ' The Double is converted to String on return using the current culture, so 1234.5 can
            ' come back as "1234,5".
            Return resultado

        End Function

        ''' <summary>
        ''' Returns the path up to and including its last backslash, so "C:\obras\projeto.dwg" gives
        ''' "C:\obras\". A path with no backslash gives an empty string, because the loop's upper
        ''' bound is then -1.
        ''' </summary>
        Public Function getDiretorio(ByVal nomeDiretorio As String)
            Dim diretorios() As String
            Dim diretorio As String = ""
            diretorios = nomeDiretorio.Split("\")

            Dim i As Integer
            For i = 0 To diretorios.Length - 2
                diretorio = diretorio & diretorios.GetValue(i) & "\"
            Next
            Return diretorio
        End Function

    End Module
End Namespace
