Option Compare Text

Imports System.IO
Imports System.Text
Imports VB = Microsoft.VisualBasic

Module MDL_Functions

    ''' <summary>
    ''' Pads Stringa on the left with Car up to Lung characters, then keeps only the rightmost Lung.
    ''' Lpad("42", 5, "0") gives "00042" and Lpad("123456", 4, "0") gives "3456". Stringa is ByRef,
    ''' so the caller's variable ends up stripped and padded too.
    ''' </summary>
    Public Function Lpad(ByRef Stringa As Object, ByRef Lung As Short, ByRef Car As Object) As Object
        ' aggiunge Lung-LEN(stringa) volte il carattere car a sinistra della stringa
        Dim i As Integer

        ' Carriage returns are removed before the length is measured, so they never count toward
        ' Lung.
        Stringa = Replace(Stringa, vbCr, "", , , vbTextCompare)

        For i = 1 To Lung - Len(Stringa)
            Stringa = Car & Stringa
        Next i

        Lpad = Right(Stringa, Lung)
    End Function

    ''' <summary>
    ''' Rpad("AB", 4, "-") gives "AB--". Longer input keeps its first Lung characters. The caller's
    ''' Stringa is changed as in Lpad.
    ''' </summary>
    Public Function Rpad(ByRef Stringa As Object, ByRef Lung As Short, ByRef Car As Object) As Object
        ' aggiunge Lung-LEN(stringa) volte il carattere car a destra della stringa
        Dim i As Integer

        Stringa = Replace(Stringa, vbCr, "", , , vbTextCompare)
        For i = 1 To Lung - Len(Stringa)
            Stringa = Stringa & Car
        Next i

        Rpad = Mid(Stringa, 1, Lung)
    End Function


    '------------------------------------------------------------------------------
    'Estrare una stringa da una stringa DoveCercare
    'partendo dalla stringa Inizia e finendo alla Finisce
    '------------------------------------------------------------------------------
    Public Function StrCercaS(ByRef Inizia As Object, ByRef Finisce As Object, ByRef DoveCercare As String) As Object
        ' Returns the text between the first match of Inizia and the next character equal to
        ' Finisce. StrCercaS("id=", ";", "x id=42;y") gives "42". If Finisce never follows, the
        ' rest of DoveCercare is returned, and if Inizia is absent the result is "". Option
        ' Compare Text makes the match case-insensitive.
        Dim appo As Object
        Dim Carattere As Object = ""
        On Error Resume Next
        Dim Equa As Short = 1

        Dim ContaSt As Object = 1

        Dim TrovaSt As Short
        Dim VettStr() As Object
        Dim Cont As Short = 1
        Dim VettStr2 As String
        Dim Vai As Short

        Equa = 1


        ContaSt = 1
        TrovaSt = 0
        VettStr2 = ""

        'assegna alla variabile lung il nr. di caratteri da estrarre
        Vai = Len(Carattere)

        'carica solo la parte utile della stringa in una matrice appoggio
        ReDim VettStr(1000)
        For ContaSt = 1 To Len(Inizia)
            VettStr(ContaSt) = Mid(Inizia, ContaSt, 1)
        Next

        For Equa = 1 To Len(DoveCercare)
            'verifica corrispondenze della stringa fra primo carattere della matrice e stringa
            appo = Mid(DoveCercare, Equa, 1)
            If appo = VettStr(Cont) Then
                If Cont = Len(Inizia) Then
                    Do Until TrovaSt = 2 Or Equa > Len(DoveCercare)
                        Equa = Equa + 1
                        appo = Mid(DoveCercare, Equa, 1)
                        ' appo holds one character, so only a one-character Finisce can end the
                        ' capture.
                        If appo = Finisce Then
                            TrovaSt = TrovaSt + 2
                            If TrovaSt = 2 Then
                                StrCercaS = VettStr2
                                Exit Function
                            End If
                        Else
                            '-                           carica la stringa di ritorno
                            VettStr2 = VettStr2 & Mid(DoveCercare, Equa, 1)
                        End If

                    Loop
                End If
                Cont = Cont + 1   'incrementa il controllore
            Else
                Equa = Equa - Cont + 1
                Cont = 1        'resetta il controllore di contatore
            End If
        Next

        StrCercaS = VettStr2

        Exit Function

    End Function
    Public Function StrCerca(ByRef TestoDaCercare As Object, ByRef DoveCercare As String) As Object
        On Error Resume Next
        Dim EquaLen As Short = 1

        Dim ContaLen As Object = 1

        Dim TrovaStr As Short
        Dim ControlloStr() As Object
        Dim ContaStr As Short = 1
        Dim ControlloCar As Short
        Dim ControlloPos As String
        Dim appo As Object

        EquaLen = 1


        ContaLen = 1
        TrovaStr = 0
        ControlloPos = ""


        ControlloCar = Len(TestoDaCercare)

        '--- carica solo la parte utile della stringa in una matrice appoggio

        ReDim ControlloStr(1000)

        For ContaLen = 1 To Len(TestoDaCercare)
            ControlloStr(ContaLen) = Mid(TestoDaCercare, ContaLen, 1)
        Next
        For EquaLen = 1 To Len(DoveCercare)
            'verifica corrispondenze della stringa fra primo carattere della matrice e stringa
            appo = Mid(DoveCercare, EquaLen, 1)
            If appo = ControlloStr(ContaStr) Then
                If ContaStr = Len(TestoDaCercare) Then
                    Do Until TrovaStr = 2 Or EquaLen > Len(DoveCercare)
                        EquaLen = EquaLen + 1
                        appo = Mid(DoveCercare, EquaLen, 1)
                        If appo = " " And Replace(ControlloPos, " ", "", , , vbTextCompare) <> "" Then
                            TrovaStr = TrovaStr + 1
                            If TrovaStr = 2 Then
                                StrCerca = ControlloPos
                                Exit Function
                            End If
                        Else
                            '-                           carica la stringa di ritorno 
                            ControlloPos = ControlloPos & Mid(DoveCercare, EquaLen, 1)
                        End If

                    Loop
                End If
                ContaStr = ContaStr + 1   '------------------------------------incrementa il controllore
            Else
                EquaLen = EquaLen - ContaStr + 1
                ContaStr = 1        '------------------------------------resetta il controllore di contatore
            End If

        Next

        StrCerca = ControlloPos

        Exit Function

    End Function


    Public Sub CreateFile(ByVal nome As String, ByVal Contenuto As String)

        Try
            Dim ToCreate As String = nome
            If File.Exists(ToCreate) Then
                File.Delete(ToCreate)
            End If
            Using ToCreateFS As FileStream = File.Create(ToCreate, 1024)
                ' GetBytes returns no byte order mark, so the file starts directly with the text.
                Dim MyContent As Byte() = New UTF8Encoding(True).GetBytes(Contenuto)
                ToCreateFS.Write(MyContent, 0, MyContent.Length)
            End Using
        Catch ex As Exception
            ' Any failure is swallowed. It is reported only when Interattivo is set.
            If Interattivo Then MsgBox("Create File Error " & ex.ToString, MsgBoxStyle.Exclamation)
        End Try

    End Sub

End Module
