' Converts distances along a Civil 3D alignment to and from station text of the form "12+05.000",
' and loads the Civil 3D COM application objects when AutoCAD loads the assembly. The four
' formataEstaca functions all follow one path: divide the value by the alignment's
' StationIndexIncrement, truncate with pegaInteiro, format the remainder to three decimals, pad it
' with verificaFormatacao, then join both parts with "+". valorEstaca reverses this by multiplying
' the part before "+" by the increment and adding the part after it. pegaInteiro and
' verificaFormatacao both split on DLLC3DDLLCommands.Ponto, so they expect the decimal separator
' that Str and Format produce to match it.
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Application
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.Civil.DatabaseServices
Imports System.Math
Imports System.Runtime
Imports System.Text


Module Util

    ''' <summary>
    ''' Sets both the size of readStringValue and how many bytes ConvertByteArrayToString reads.
    ''' </summary>
    Public Const MAX_STRING_LENGTH As Int32 = 256

    ''' <summary>
    ''' Module-level instances, created once and shared by every caller of the module.
    ''' </summary>
    Public oSentinelKey As New SentinelKey()
    Public oSentinelKeysLicenSe As New SentinelKeysLicense()
    Public oFeatureInfo As New SentinelKey.FeatureInfo()
    Public separadorVirgula As String = ","
    Public separadorPonto As String = ","

    ''' <summary>
    ''' With an upper bound of MAX_STRING_LENGTH this holds 257 bytes, indexes 0 to 256.
    ''' </summary>
    Private readStringValue(MAX_STRING_LENGTH) As Byte
    Private stringLen As Int32 = 48

    ''' <summary>
    ''' Reads exactly indexes 0 to 255 and drops every zero byte wherever it appears, so a zero is
    ''' not treated as the end of the text; the array must have at least 256 elements or indexing
    ''' fails.
    ''' </summary>
    Private Function ConvertByteArrayToString(ByVal btText() As Byte) As String
        Dim strText As String
        Dim Idx As Integer
        Idx = 0
        While Idx <= MAX_STRING_LENGTH - 1
            If btText(Idx) <> 0 Then strText = strText & Chr(btText(Idx))
            Idx = Idx + 1
        End While
        Return strText
    End Function

    Public Function ChecaHardLock() As String

        Return ""

    End Function

    ''' <summary>
    ''' Formats a distance as station text using the increment of the alignment that owns the given
    ''' profile; apart from where the increment comes from, it computes the same way as
    ''' formataEstacaExibeAlinhHorizontal.
    ''' </summary>
    Public Function formataEstacaExibeAlinhVertical(ByVal oProfile As Autodesk.AECC.Interop.Land.AeccProfile, ByVal formataValor As Double) As String

        Dim [char] As String
        Dim parte1 As Integer
        Dim parte2 As Integer
        Dim existePonto As Boolean
        Dim contador As Integer
        Dim indexIncrement As Double
        Dim ParteEsquerda As String
        Dim ParteDireita As String
        Dim finalString As String
        Dim tamanho As Integer
        Dim valorStringando As String

        ' The profile's parent alignment supplies the increment, such as 20 or 100, that one whole
        ' station stands for.
        indexIncrement = oProfile.Alignment.StationIndexIncrement

        ' Implicit Double-to-String conversion, which uses the current culture's decimal
        ' separator.
        valorStringando = formataValor

        tamanho = Len(valorStringando)

        For contador = 0 To (tamanho - 1)

            [char] = Mid(valorStringando, contador + 1, 1)

            If [char] = DLLC3DDLLCommands.Ponto Then

                existePonto = True

            End If

            If existePonto = False Then

                parte1 = parte1 + 1

            End If

            If existePonto = True Then

                parte2 = parte2 + 1

            End If

        Next

        Dim parteFinalInteira As Double

        ' Values below one increment, including zero and negatives, skip the division and get a
        ' whole-station part of zero.
        If formataValor >= indexIncrement Then

            parteFinalInteira = formataValor / indexIncrement

            ' Str always writes a period and a leading space, so with Ponto as a period 1205 / 100
            ' becomes " 12.05" and pegaInteiro truncates it to 12.
            ParteEsquerda = pegaInteiro(Str(parteFinalInteira))

        Else

            ' The number 0 is stored as the text "0" in the String variable.
            ParteEsquerda = 0

        End If

        Dim parteFinalDecimal As Double

        ' ParteEsquerda is text here and is converted back to a number for the product; for 1205
        ' with increment 100 this gives 1205 - 1200 = 5.
        parteFinalDecimal = formataValor - (ParteEsquerda * indexIncrement)

        ' Any nonzero remainder, including a negative one, is rounded to three decimals, so 5
        ' becomes "5.000".
        If (formataValor - (ParteEsquerda * indexIncrement) <> 0) Then

            ParteDireita = Format(formataValor - (Val(ParteEsquerda) * indexIncrement), "#0.000")

        Else

            'torno a linha abaixo "ParteDireita = parteFinalDecimal" na linha abaixo porque isso pode
            'gerar problemas de unidade dos eixos no AutoCad, devido ao numero imenso de casas decimais
            'gerado na variavel parteFinalDecimal. Essas unidades com muitas casas decimais geram
            'memoria robusta de trabalho necessaria para o AutoCad.

            If parteFinalDecimal < 1 Then
                ' This branch runs only when the remainder is exactly zero, so it yields "0.000",
                ' the same text the other branch would give.
                ParteDireita = Format(parteFinalDecimal, "#0.000")
            Else
                ParteDireita = "0.000"
            End If

        End If

        ' Left-pads the remainder so its whole-number part has one digit fewer than the
        ' increment's text, e.g. "5.000" becomes "05.000" for an increment of 100.
        ParteDireita = verificaFormatacao(ParteDireita, indexIncrement)

        ' With 1205 and an increment of 100 the result is "12+05.000"; with 245 and an increment
        ' of 20 it is "12+5.000".
        finalString = ParteEsquerda & "+" & ParteDireita

        formataEstacaExibeAlinhVertical = finalString

    End Function
    ''' <summary>
    ''' Same station formatting as formataEstacaExibeAlinhVertical, but it reads the increment
    ''' directly from the given alignment.
    ''' </summary>
    Public Function formataEstacaExibeAlinhHorizontal(ByVal oAlignment As Autodesk.AECC.Interop.Land.AeccAlignment, ByVal formataValor As Double) As String

        Dim [char] As String
        Dim parte1 As Integer
        Dim parte2 As Integer
        Dim existePonto As Boolean
        Dim contador As Integer
        Dim indexIncrement As Double
        Dim ParteEsquerda As String
        Dim ParteDireita As String
        Dim finalString As String
        Dim tamanho As Integer
        Dim valorStringando As String

        indexIncrement = oAlignment.StationIndexIncrement

        valorStringando = formataValor

        tamanho = Len(valorStringando)

        For contador = 0 To (tamanho - 1)

            [char] = Mid(valorStringando, contador + 1, 1)

            If [char] = DLLC3DDLLCommands.Ponto Then

                existePonto = True

            End If

            If existePonto = False Then

                parte1 = parte1 + 1

            End If

            If existePonto = True Then

                parte2 = parte2 + 1

            End If

        Next

        Dim parteFinalInteira As Double

        If formataValor >= indexIncrement Then

            parteFinalInteira = formataValor / indexIncrement

            ParteEsquerda = pegaInteiro(Str(parteFinalInteira))

        Else

            ParteEsquerda = 0

        End If

        Dim parteFinalDecimal As Double

        parteFinalDecimal = formataValor - (ParteEsquerda * indexIncrement)

        If (formataValor - (ParteEsquerda * indexIncrement) <> 0) Then

            ParteDireita = Format(formataValor - (Val(ParteEsquerda) * indexIncrement), "#0.000")

        Else

            'torno a linha abaixo "ParteDireita = parteFinalDecimal" na linha abaixo porque isso pode
            'gerar problemas de unidade dos eixos no AutoCad, devido ao numero imenso de casas decimais
            'gerado na variavel parteFinalDecimal. Essas unidades com muitas casas decimais geram
            'memoria robusta de trabalho necessaria para o AutoCad.

            If parteFinalDecimal < 1 Then
                ParteDireita = Format(parteFinalDecimal, "#0.000")
            Else
                ParteDireita = "0.000"
            End If

        End If

        ParteDireita = verificaFormatacao(ParteDireita, indexIncrement)

        finalString = ParteEsquerda & "+" & ParteDireita

        formataEstacaExibeAlinhHorizontal = finalString

    End Function
    ''' <summary>
    ''' For the same alignment and value this returns the same text as
    ''' formataEstacaExibeAlinhHorizontal; its split into whole and remainder is identical.
    ''' </summary>
    Public Function formataEstacaExibeVerticalPorEstaca(ByVal oAlignment As Autodesk.AECC.Interop.Land.AeccAlignment, ByVal formataValor As Double) As String

        Dim [char] As String
        Dim parte1 As Integer
        Dim parte2 As Integer
        Dim existePonto As Boolean
        Dim contador As Integer
        Dim indexIncrement As Double
        Dim ParteEsquerda As String
        Dim ParteDireita As String
        Dim finalString As String
        Dim tamanho As Integer
        Dim valorStringando As String

        indexIncrement = oAlignment.StationIndexIncrement

        valorStringando = formataValor

        tamanho = Len(valorStringando)

        For contador = 0 To (tamanho - 1)

            [char] = Mid(valorStringando, contador + 1, 1)

            If [char] = "." Then

                existePonto = True

            End If

            If existePonto = False Then

                parte1 = parte1 + 1

            End If

            If existePonto = True Then

                parte2 = parte2 + 1

            End If

        Next

        Dim parteFinalInteira As Double

        If formataValor >= indexIncrement Then

            parteFinalInteira = formataValor / indexIncrement

            ParteEsquerda = pegaInteiro(Str(parteFinalInteira))

        Else

            ParteEsquerda = 0

        End If

        Dim parteFinalDecimal As Double

        parteFinalDecimal = formataValor - (ParteEsquerda * indexIncrement)

        If (formataValor - (ParteEsquerda * indexIncrement) <> 0) Then

            ParteDireita = Format(formataValor - (Val(ParteEsquerda) * indexIncrement), "#0.000")

        Else

            'torno a linha abaixo "ParteDireita = parteFinalDecimal" na linha abaixo porque isso pode
            'gerar problemas de unidade dos eixos no AutoCad, devido ao numero imenso de casas decimais
            'gerado na variavel parteFinalDecimal. Essas unidades com muitas casas decimais geram
            'memoria robusta de trabalho necessaria para o AutoCad.

            If parteFinalDecimal < 1 Then
                ParteDireita = Format(parteFinalDecimal, "#0.000")
            Else
                ParteDireita = "0.000"
            End If

        End If

        ParteDireita = verificaFormatacao(ParteDireita, indexIncrement)

        finalString = ParteEsquerda & "+" & ParteDireita

        formataEstacaExibeVerticalPorEstaca = finalString


    End Function

    ''' <summary>
    ''' Computes the station text exactly as formataEstacaExibeVerticalPorEstaca does, from the
    ''' alignment's increment.
    ''' </summary>
    Public Function formataEstacaExibeHorizontalPorEstaca(ByVal oAlignment As Autodesk.AECC.Interop.Land.AeccAlignment, ByVal formataValor As Double) As String

        Dim [char] As String
        Dim parte1 As Integer
        Dim parte2 As Integer
        Dim existePonto As Boolean
        Dim contador As Integer
        Dim indexIncrement As Double
        Dim ParteEsquerda As String
        Dim ParteDireita As String
        Dim finalString As String
        Dim tamanho As Integer
        Dim valorStringando As String

        indexIncrement = oAlignment.StationIndexIncrement

        valorStringando = formataValor

        tamanho = Len(valorStringando)

        For contador = 0 To (tamanho - 1)

            [char] = Mid(valorStringando, contador + 1, 1)

            If [char] = "." Then

                existePonto = True

            End If

            If existePonto = False Then

                parte1 = parte1 + 1

            End If

            If existePonto = True Then

                parte2 = parte2 + 1

            End If

        Next

        Dim parteFinalInteira As Double

        If formataValor >= indexIncrement Then

            parteFinalInteira = formataValor / indexIncrement

            ParteEsquerda = pegaInteiro(Str(parteFinalInteira))

        Else

            ParteEsquerda = 0

        End If

        Dim parteFinalDecimal As Double

        parteFinalDecimal = formataValor - (ParteEsquerda * indexIncrement)

        If (formataValor - (ParteEsquerda * indexIncrement) <> 0) Then

            ParteDireita = Format(formataValor - (Val(ParteEsquerda) * indexIncrement), "#0.000")

        Else

            'torno a linha abaixo "ParteDireita = parteFinalDecimal" na linha abaixo porque isso pode
            'gerar problemas de unidade dos eixos no AutoCad, devido ao numero imenso de casas decimais
            'gerado na variavel parteFinalDecimal. Essas unidades com muitas casas decimais geram
            'memoria robusta de trabalho necessaria para o AutoCad.

            If parteFinalDecimal < 1 Then
                ParteDireita = Format(parteFinalDecimal, "#0.000")
            Else
                ParteDireita = "0.000"
            End If

        End If

        ParteDireita = verificaFormatacao(ParteDireita, indexIncrement)

        finalString = ParteEsquerda & "+" & ParteDireita

        formataEstacaExibeHorizontalPorEstaca = finalString


    End Function


    ''' <summary>
    ''' Returns the characters before the first Ponto as a Long, truncating toward zero instead of
    ''' rounding; text without Ponto is converted whole.
    ''' </summary>
    Public Function pegaInteiro(ByVal parte1 As String) As Long

        Dim [char] As String
        Dim existePonto As Boolean
        Dim resultadoLogico As Boolean
        Dim contador As Integer
        Dim stringRetorno As String
        Dim tamanho As Integer

        stringRetorno = ""
        tamanho = Len(parte1)
        resultadoLogico = False

        For contador = 0 To (tamanho - 1)

            ' Characters are collected only until the first Ponto has been seen.
            If Mid(parte1, contador + 1, 1) <> DLLC3DDLLCommands.Ponto And resultadoLogico = False Then
                stringRetorno = stringRetorno & Mid(parte1, contador + 1, 1)
            End If

            If Mid(parte1, contador + 1, 1) = DLLC3DDLLCommands.Ponto Then
                resultadoLogico = True
                ' Moving the counter to the end stops the For loop after the first Ponto.
                contador = tamanho
            End If
        Next

        ' Str puts a leading space before non-negative numbers, so a fraction such as " .5" leaves
        ' only " " before the period; that case returns 0 instead of calling CLng.
        If stringRetorno <> " " Then
            Return CLng(stringRetorno)
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Pads the remainder text with leading zeros so its digits before Ponto equal the length of
    ''' the increment's text minus one; text that already has that many digits or more is returned
    ''' unchanged.
    ''' </summary>
    Public Function verificaFormatacao(ByVal parte2 As String, ByVal indexIncrement As String) As String
        Dim [char] As String
        Dim contador As Integer
        Dim inteiroIncrement As Integer
        Dim tamanhoParte2 As Integer
        Dim contadorInteiro As Integer
        Dim parteFInal As String
        Dim zerosQueRestam As Integer
        Dim contadorB As Integer
        Dim existePonto As Boolean

        ' The increment arrives as text, so 20 gives length 2 and 100 gives length 3.
        inteiroIncrement = Len(indexIncrement)

        tamanhoParte2 = Len(parte2)
        existePonto = False

        ' Counts characters before the first Ponto, the minus sign included; text without Ponto
        ' counts every character.
        For contador = 0 To (tamanhoParte2 - 1)
            If Mid(parte2, contador + 1, 1) <> DLLC3DDLLCommands.Ponto And existePonto = False Then
                contadorInteiro = contadorInteiro + 1
            End If

            If Mid(parte2, contador + 1, 1) = DLLC3DDLLCommands.Ponto Then
                existePonto = True
                contador = tamanhoParte2
            End If
        Next

        If (contadorInteiro = inteiroIncrement - 1) Then
            parteFInal = parte2
        End If

        If (contadorInteiro < inteiroIncrement - 1) Then

            ' For an increment of 1000 the target is 3 digits, so "5.000" needs 2 zeros and
            ' becomes "005.000".
            zerosQueRestam = inteiroIncrement - 1 - contadorInteiro

            For contadorB = 0 To (zerosQueRestam - 1)

                parte2 = "0" & parte2

            Next

            parteFInal = parte2

        End If


        If (contadorInteiro > inteiroIncrement - 1) Then

            parteFInal = parte2

        End If

        Return parteFInal


    End Function

    ''' <summary>
    ''' Parses station text back into a distance along the alignment, undoing the formataEstaca
    ''' functions.
    ''' </summary>
    Public Function valorEstaca(ByVal valor As String, ByVal oAlignment As Autodesk.AECC.Interop.Land.AeccAlignment) As String

        Dim valorRetorno As Double
        Dim parte1 As String
        Dim parte2 As String
        Dim indexIncrement As Integer
        Dim [char] As String
        Dim contador As Integer
        Dim existeMais As Boolean
        Dim posicaoMais As Integer
        Dim tamanho As Integer

        parte1 = String.Empty
        parte2 = String.Empty

        ' Removes the prefix that ListViewSubItem.ToString adds, so a list cell can be passed in
        ' directly.
        valor = valor.Replace("ListViewSubItem: {", "")

        ' Stored as Integer, so a fractional increment is rounded before it is used in the
        ' multiplication.
        indexIncrement = oAlignment.StationIndexIncrement
        tamanho = Len(valor)
        existeMais = False

        For contador = 1 To tamanho
            [char] = Mid(valor, contador, 1)
            ' Only the first "+" splits the text; everything before it becomes the station number.
            If [char] = "+" Then

                existeMais = True
                posicaoMais = contador + 1
                ' Pushing the counter past the end leaves the loop right after the "+".
                contador = tamanho + 1

            ElseIf existeMais = False And [char] <> "+" Then

                parte1 = parte1 & [char]

            End If

        Next

        If existeMais Then
            ' The rest of valor after "+"; Val stops at a closing brace, so
            ' "ListViewSubItem: {12+005.000}" and "12+005.000" both give 5.
            parte2 = Mid(valor, posicaoMais)
        End If

        ' "12+05.000" with an increment of 100 gives 12 * 100 + 5 = 1205; text without "+" leaves
        ' parte2 empty, so "7" gives 700.
        valorRetorno = Val(parte1) * indexIncrement + Val(parte2)

        ' The Double is converted to text on return, using the current culture's decimal
        ' separator.
        Return valorRetorno

    End Function

    ''' <summary>
    ''' Returns the folder part of a path, keeping its trailing backslash: "C:\a\b.dwg" gives
    ''' "C:\a\", and a path without any backslash gives an empty string.
    ''' </summary>
    Public Function getDiretorio(ByVal nomeDiretorio As String)

        Dim Strarr() As String
        Dim retorno As String
        Dim contador As Integer

        retorno = ""

        Strarr = nomeDiretorio.Split("\")

        ' Stops before the last element, which is the file name, or the empty piece that follows a
        ' trailing backslash.
        For contador = 0 To (Strarr.Length - 2)

            retorno = retorno & Strarr.GetValue(contador) & "\"

        Next

        Return retorno

    End Function


End Module

''' <summary>
''' AutoCAD calls Initialize when it loads the assembly, because the class implements
''' IExtensionApplication.
''' </summary>
Public Class DLLC3DDLLApp
    Implements Autodesk.AutoCAD.Runtime.IExtensionApplication
    ''' <summary>
    ''' Shared fields keep the initialized COM objects for as long as the loaded class stays in
    ''' memory.
    ''' </summary>
    Shared _aeccXApplication As Autodesk.AECC.Interop.UiLand.AeccApplication
    Shared _aeccXRoadwayApplication As Autodesk.AECC.Interop.UiRoadway.AeccRoadwayApplication

    ''' <summary>
    ''' Connects the Land and Roadway COM application objects to the running AutoCAD instance before
    ''' any other code in the assembly uses them.
    ''' </summary>
    Public Sub Initialize() Implements Autodesk.AutoCAD.Runtime.IExtensionApplication.Initialize

        ' get the Civil 3D base Application object.
        Dim iApp As Autodesk.AutoCAD.Interop.IAcadApplication
        ' The COM application object of the running session, which both Civil 3D objects need for
        ' Init.
        iApp = Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication

        ' Initialize the AeccApplication object.
        _aeccXApplication = New Autodesk.AECC.Interop.UiLand.AeccApplicationClass
        _aeccXApplication.Init(iApp)

        _aeccXRoadwayApplication = New Autodesk.AECC.Interop.UiRoadway.AeccRoadwayApplicationClass
        ' The Roadway object is initialized the same way, from the same AutoCAD application
        ' object.
        _aeccXRoadwayApplication.Init(iApp)

    End Sub

    Public Sub Terminate() Implements Autodesk.AutoCAD.Runtime.IExtensionApplication.Terminate
    End Sub
End Class
