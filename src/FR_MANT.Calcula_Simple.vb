' Turns formula text into numbers and switches the form's fields, group boxes, buttons, grids and
' rich-text box between edit, read-only, search and normal display. Calcula_Simple works out "FUN"
' expressions through Procesa_Funcion and plain arithmetic with its own scanner.
' Procesa_Funciones_Internas takes out parenthesised groups from the innermost outwards, replacing
' each "FUN" group with its value, before the whole text is handled. Mk_Enabled, Mk_Normal and
' Mk_Select walk the shared MTxt, MCua, MBot and Grid collections and set each control from its
' Act or VisSNX code together with the Es_Modi, Es_Alta, Buscando and Imprimiendo flags.
Partial Public Class FR_MANT
    Inherits System.Windows.Forms.Form


    Private Function Calcula_Simple(Tira As String) As Double
        ' A double minus becomes a plus before anything else, so "5--2" is read as "5+2".
        Tira = Replace(Tira, "--", "+")

        If Mid(Tira, 1, 3) = "FUN" Then
            'El code lo sacamos directamente de Procesa_Funcion, ya que no veo todavía la necesidad
            'de mandar llamar a la función Calcula_Simple()
            Tira = Replace(Tira, "FUN-TOTAL+LIS", "FUN-TOTAL--LIS")

            Select Case (Tira)
                Case "FUN-SIVALOR0-1=0"
                    ' The string "1" is converted to the Double 1 on return.
                    Calcula_Simple = "1"
                    Exit Function
                Case "FUN-SIVALOR0-1=1"
                    Calcula_Simple = "1"
                    Exit Function
                Case Else
                    Calcula_Simple = Valor(Procesa_Funcion(Tira))
                    Exit Function
            End Select

        Else
            Tira = Replace(Tira, " ", "")

            ''En versiones anteriores a la 2003, puede dar error por la limitación
            ''de 256 caracteres en una cadena. En la 2003 están limitados por la 
            ''memoria.

            Dim Pos As Short
            Pos = 1
            Dim Total As Decimal
            Total = 0
            Dim Linea As Decimal
            Linea = 0
            Dim Parcial As String
            Parcial = "+"
            Dim Ope As String
            Dim Puntos As Boolean
            Dim Signo As Boolean
            Signo = False
            ' Terms are applied strictly left to right with no operator precedence: "2+3*4" gives
            ' (0+2+3)*4 = 20, not 14.
            Do
                Puntos = False
                Dim Contp As Short
                Contp = 0

                Ope = Mid(Tira, Pos, 1)
                ' Past the end of the text Mid returns "", and InStr with an empty search string
                ' returns 1, so the digit loop also stops at the end of the text.
                Do While InStr("+-*/", Ope) = 0
                    ' Comma and point both act as the decimal separator; each later digit adds
                    ' digit/10^n, so "1,25" builds 1 + 0.2 + 0.05.
                    If Ope = "," Or Ope = "." Then
                        Puntos = True
                    Else
                        If Trim(Ope) <> "" Then
                            If Puntos Then
                                Contp = Contp + 1
                                Dim cp As Decimal
                                cp = Val(Ope)
                                cp = cp / (10 ^ Contp)
                                Linea = Linea + cp
                            Else
                                Linea = (Linea * 10) + Val(Ope)
                            End If
                        End If
                    End If
                    Pos = Pos + 1
                    Ope = Mid(Tira, Pos, 1)
                Loop

                ' Signo is set by a run of minus signs after an operator, so "5*-2" gives 5 * -2 =
                ' -10.
                If Signo Then
                    Linea = -(Linea)
                    Signo = False
                End If

                Select Case (Parcial)
                    Case "*"
                        Total = Total * Linea
                    Case "/"
                        ' Dividing by zero sets the running total to 0 rather than raising an
                        ' error.
                        If Linea = 0 Then
                            Total = 0
                        Else
                            Total = Total / Linea
                        End If
                    Case "-"
                        Total = Total - Linea
                    Case "+"
                        Total = Total + Linea
                    Case Else
                        Total = Total
                End Select
                ' The operator that ended this term is kept and applied to the next term; at the
                ' end of the text it is "".
                Parcial = Ope

                Pos = Pos + 1
                If Pos > Len(Tira) Then
                    Exit Do
                End If

                ' Each extra minus flips the sign of the next term, so "3---2" gives 3 - (+2) = 1.
                Do While Mid(Tira, Pos, 1) = "-"
                    Signo = Not Signo
                    Pos = Pos + 1
                Loop

                Do While Mid(Tira, Pos, 1) = "+"
                    Pos = Pos + 1
                Loop

                Linea = 0
            Loop
            Calcula_Simple = Total
        End If
    End Function

    Private Function Procesa_Funciones_Internas(Txt As String) As String
' Each pass finds the first ")" and works on the group opened by the last "(" before it, which is
' the innermost one. It splices the result back and starts again until no ")" is left.
Empezar:
        Dim Pos As Short
        'REM Antes del return procesa los FUN internos, con una notación de parentesis
        Dim C As String
        Pos = 0
        Dim Tira As String
        Tira = ""
        Dim Sp As Short
        ''FUN-CUT(PAD1(ALU-MATRI=1,3) & ALU-APELL1 & ALU-APELL2,08,20) 
        Do While Pos <= Len(Txt)

            Pos = Pos + 1
            C = Mid(Txt, Pos, 1)
            If C = "(" Then
                ' Sp is the position just before "(", so the text kept before the group leaves out
                ' the bracket itself.
                Sp = Pos - 1
                Tira = ""
            End If

            If C = ")" Then
                Tira = Procesa_Funcion_Interna(Tira)
                ' The group together with its brackets is replaced by its processed text. Only up
                ' to 500 characters after the ")" are kept.
                Txt = Trim(Mid(Txt, 1, Sp) & Tira & Mid(Txt, Pos + 1, 500))
                GoTo Empezar
            End If

            ' The opening bracket is not added to the group text.
            If Not (Tira = "" And C = "(") Then
                Tira = Tira + C
            End If
        Loop


        ' When no brackets remain, the whole text goes through the same FUN check.
        Procesa_Funciones_Internas = Procesa_Funcion_Interna(Txt)
    End Function

    Private Function Procesa_Funcion_Interna(Tira As String) As String
        ' Only text that starts with "FUN" is evaluated. Anything else comes back unchanged, so
        ' for a group like "(ALU-MATRI=1,3)" only its brackets are removed.
        If Mid(Tira, 1, 3) = "FUN" Then
            Procesa_Funcion_Interna = Valor(Procesa_Funcion(Tira))
        Else
            Procesa_Funcion_Interna = Tira
        End If
    End Function

    Private Sub Mk_Normal()
        'REM Pone todos los campos a tipo de presentacion normal.
        Dim I As Short
        ' This covers indices 0 to UBound-1, as all loops over these collections here do.
        For I = 0 To UBound(MTxt) - 1
            Dim T As MiTextbox
            T = MTxt(I)
            Color_Texto(MTxt(I), False)
            ' The field's own length limit Max is restored, which undoes the limits set in search
            ' mode.
            T.MaxLength = T.Max

            ' Codes "B" and "U" mark fields shown only while selecting; "A" marks fields hidden
            ' while selecting.
            If T.VisSNX = "B" Or T.VisSNX = "U" Then
                T.Visible = False
            End If

            'Volver a poner a visible los campos marcados
            If T.VisSNX = "A" Then
                T.Visible = True
            End If
            T = Nothing
        Next I
    End Sub

    Private Sub Mk_Enabled(Enablados As Boolean)
        Dim I As Short
        Dim Ac As String

        If Not Enablados Then
            '!!!!Inicio Transformando Metodo del ActiveX
            Disablando = True

        End If

        If CampoRtf <> "" Then
            If Enablados Then
                MiRtf.Enabled = True
            Else
                MiRtf.Enabled = False
            End If
        End If

        If Not Enablados Then
            If InStr(Msg1.Text, "Intro(modificar)") > 0 Then
                ' Once editing is disabled, the help line drops the modify, delete and add key
                ' hints.
                Msg1.Text = Replace(Msg1.Text, "Teclas cursor, Intro(modificar), B(borrar), A(añadir)", "Teclas cursor")
                Mensaje_Ayuda = Msg1.Text
                iMensaje_Ayuda = 1
            End If

            For I = 1 To Tot_Grids
                Registro_Grid(I)
            Next I
        Else
            For I = 1 To Tot_Grids
                Grid(I).Enabled = True
            Next I
        End If

        For I = 0 To UBound(MCua) - 1
            Dim M As MiGroupBox
            M = MCua(I)
            Ac = M.Act

            ' For group boxes, "M" is locked only while modifying and otherwise follows Enablados;
            ' "N" is always disabled and "S" always enabled.
            If Ac = "M" And Es_Modi Then
                M.Enabled = False
            ElseIf Ac = "N" Then
                M.Enabled = False
            ElseIf Ac = "S" Then
                M.Enabled = True
            Else
                M.Enabled = Enablados
            End If
            M = Nothing
        Next I


        For I = 0 To UBound(MTxt) - 1
            If Mid(MTxt(I).Nombre, 1, 6) <> "LISCTR" Then
                Dim T As MiTextbox
                T = MTxt(I)

                Ac = MTxt(I).Act
                If Enablados = False Then
                    ' Disabling clears CambiadoEnable on every field, so the Act rules below are
                    ' applied to each of them. When enabling, fields with CambiadoEnable set keep
                    ' their state except for the "C" and search rules further down.
                    MTxt(I).CambiadoEnable = False
                End If
                If Not MTxt(I).CambiadoEnable Then

                    If Ac = "M" And Es_Modi Then
                        T.ReadOnly = True
                    ElseIf Ac = "N" Then
                        ' An "N" field stays editable during a search only if it has a Con value,
                        ' so it can take search criteria.
                        If Buscando And T.Con <> "" Then
                            ToolTip1.SetToolTip(MTxt(I), MTxt(I).Nombre & ": Utilice > < : para buscar")
                            T.ReadOnly = False
                        Else
                            If T.Con <> "" Then
                                ToolTip1.SetToolTip(MTxt(I), MTxt(I).Nombre & ":" & MTxt(I).Txt)
                            End If
                            T.ReadOnly = True
                        End If
                    ElseIf Ac = "S" Then
                        T.ReadOnly = False

                    Else
                        If Buscando Then
                            If T.Con <> "" Then
                                ToolTip1.SetToolTip(MTxt(I), MTxt(I).Nombre & ": Utilice > < : para buscar")
                                T.ReadOnly = Not Enablados
                            ElseIf Fic = "BORI01" Then
                                If Not Es_Del_Fichero(T.Nombre, T.Lis) Then
                                    T.ReadOnly = True
                                Else
                                    T.ReadOnly = False
                                End If
                            Else
                                T.ReadOnly = False

                            End If
                        Else
                            If T.Con <> "" Then
                                ToolTip1.SetToolTip(MTxt(I), MTxt(I).Nombre & ":" & MTxt(I).Txt)
                            End If

                            If T.Act <> "L" Then
                                T.ReadOnly = Not Enablados
                            End If
                        End If
                    End If
                End If

                ' A "C" field is editable only outside modify, insert and search, and this
                ' overrides the rules above.
                If Ac = "C" Then
                    If Es_Modi Or Es_Alta Or Buscando Then
                        T.ReadOnly = True
                    Else
                        T.ReadOnly = False
                    End If
                End If

                If Buscando Then
                    ' And binds tighter than Or here: the name is longer than Lfic, or (Con is set
                    ' and the name is at least Lfic-1 characters long).
                    If Len(T.Nombre) > Lfic Or T.Con <> "" And Len(MTxt(I).Nombre) - Lfic + 1 > 0 Then
                        ' A field counts as part of the current file either through its list, or
                        ' when its name ends with the Lfic-character file code Fic.
                        If (T.Lis <> "" And Es_De_Este_Fichero(T.Nombre, T.Lis)) Or (Mid(MTxt(I).Nombre, Len(MTxt(I).Nombre) - Lfic + 1, Lfic) = Fic) Then
                            If T.Lis <> "" Then
                                ' Fields of a grid whose query contains GROUP stay read-only in
                                ' search.
                                If InStr(Grid(Gi(T.Lis)).Con, "GROUP") > 0 Then
                                    T.ReadOnly = True
                                Else
                                    T.ReadOnly = False

                                End If
                            Else
                                T.ReadOnly = False
                            End If
                        ElseIf Not Automatico Then
                            If MTxt(I).Nombre = "BUS01" Or MTxt(I).Nombre = "BUS02" Then
                                T.ReadOnly = True
                            End If
                        End If
                    ElseIf Not Es_Del_Fichero(MTxt(I).Nombre, "") Then
                        T.ReadOnly = True
                    End If
                    ' Search criteria may be longer than the field itself, so the limit is raised
                    ' to 32000 while searching.
                    T.MaxLength = 32000
                Else
                    T.MaxLength = T.Max
                End If
                T = Nothing
                Color_Texto(MTxt(I), False)
                Enable_Cuadro(MTxt(I))
            End If
        Next I

        For I = 0 To UBound(MBot) - 1
            Dim B As MiButton
            B = MBot(I)
            Ac = B.Act
            ' Buttons with Act "A" are never touched, and those named HER... are handled only when
            ' their Act is "N".
            If Ac <> "A" And (Mid(B.Nombre, 1, 3) <> "HER" Or Ac = "N") Then

                ' Unlike text fields, an "M" button is enabled only while modifying. A "C" button
                ' is enabled only outside modify and insert, and a "B" button only while
                ' searching.
                If Ac = "M" And Es_Modi Then
                    B.Enabled = True
                ElseIf Ac = "M" Then
                    B.Enabled = False
                ElseIf Ac = "N" Then
                    B.Enabled = False
                ElseIf Ac = "S" Then
                    B.Enabled = True
                ElseIf Ac = "C" Then
                    If Not Es_Modi And Not Es_Alta Then
                        B.Enabled = True
                    Else
                        B.Enabled = False
                    End If
                ElseIf Ac = "B" Then
                    If Buscando Then
                        B.Enabled = True
                    Else
                        B.Enabled = False
                    End If
                Else
                    B.Enabled = Enablados
                End If
            End If
            B = Nothing
        Next I


        '!!!!Fin Transformando Metodo del ActiveX
        If Not Enablados Then
            Disablando = False
        End If

    End Sub

    Private Sub Mk_Select()
        Dim I As Short
        For I = 0 To UBound(MTxt) - 1

            Dim T As MiTextbox
            T = MTxt(I)
            Color_Texto(MTxt(I), False)

            If Not T.ReadOnly Then
                ' Editable fields lose their length limit while selecting; Mk_Normal brings back
                ' Max.
                T.MaxLength = 0
            End If

            If T.VisSNX = "B" Then
                T.Visible = True
            End If
            '!!! REM Hay que estudiar si ha de ser así
            If T.VisSNX = "U" And Not Imprimiendo Then
                T.Visible = True
            End If

            If T.VisSNX = "A" And Not Imprimiendo Then
                T.Visible = False
            End If
            T = Nothing

        Next I
    End Sub

End Class
