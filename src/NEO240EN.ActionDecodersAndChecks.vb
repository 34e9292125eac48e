Partial Public Class NEO240EN

    '-------------------------------------------------------------------------------
    '- PRIVATE VARS
    '-------------------------------------------------------------------------------

    '----------------------------------------------------------------------------------------------------------
    ' ACTION DECODERS FOR UNDO, ECT..
    '----------------------------------------------------------------------------------------------------------
    Private Shared Function fDecodeActionUndo(ByVal act As sT_ACTION) As Object

        ' Every failed check returns Nothing. The result type is Object, so callers have to test
        ' for Nothing before casting.
        fDecodeActionUndo = Nothing

        '1. Comprobamos que el array existe
        If act.action Is Nothing Then Exit Function

        '2. Comprobamos la longitud correcta.
        If act.action.Length < 4 Then Exit Function

        '3. Damos la vuelta a cada par de bytes del array (para tratarlo mejor)
        Dim lgb As Integer
        For lgb = 0 To act.action.Length - 1 Step 2
            ' The swap is done on act.action itself, not on a copy, so the caller's array stays in
            ' swapped order after this call. Each stored word is high byte first. After the swap,
            ' BitConverter (which reads low byte first on x86) gets the right value: 03 F1 becomes
            ' F1 03 and reads as 1009. An array of odd length throws ArgumentException here,
            ' because the last pair has only one byte.
            System.Array.Reverse(act.action, lgb, 2)
        Next lgb

        Dim ptrb As Integer
        Dim id, count As UShort
        ptrb = 0

        'id commando
        id = BitConverter.ToUInt16(act.action, ptrb) : ptrb += 2
        If (id <> ACTION_UNDO_CHANGES) Then Exit Function

        'count bytes
        count = BitConverter.ToUInt16(act.action, ptrb) : ptrb += 2
        ' count is the number of bytes after the 4-byte header. Undo carries no payload, so the
        ' array must be exactly 4 bytes.
        If (count + 4 <> act.action.Length) Then Exit Function
        If (count <> 0) Then Exit Function

        Dim txt_info As String = My.Resources.StringResources.DeshacerCambios

        ' Preparamos la respuesta
        Dim res As New sT_Action_Undo_Changes
        res.id = act.id
        res.name = act.name
        res.desc = act.desc
        res.info = txt_info

        Return res

    End Function

    Private Shared Function fDecodeActionEnterEMG(ByVal act As sT_ACTION) As Object

        fDecodeActionEnterEMG = Nothing

        '1. Comprobamos que el array existe
        If act.action Is Nothing Then Exit Function

        '2. Comprobamos la longitud correcta.
        If act.action.Length < 4 Then Exit Function

        '3. Damos la vuelta a cada par de bytes del array (para tratarlo mejor)
        Dim lgb As Integer
        For lgb = 0 To act.action.Length - 1 Step 2
            System.Array.Reverse(act.action, lgb, 2)
        Next lgb

        Dim ptrb As Integer
        Dim id, count As UShort
        ptrb = 0

        'id commando
        id = BitConverter.ToUInt16(act.action, ptrb) : ptrb += 2
        If (id <> ACTION_ENTER_EMG) Then Exit Function

        'count bytes
        count = BitConverter.ToUInt16(act.action, ptrb) : ptrb += 2
        ' Same in-place swap and header rules as undo: type 1010 with no payload.
        If (count + 4 <> act.action.Length) Then Exit Function
        If (count <> 0) Then Exit Function

        Dim txt_info As String = My.Resources.StringResources.ActivarEMG

        ' Preparamos la respuesta
        Dim res As New sT_Action_Enter_EMG
        res.id = act.id
        res.name = act.name
        res.desc = act.desc
        res.info = txt_info

        Return res

    End Function

    Private Shared Function fDecodeActionExitEMG(ByVal act As sT_ACTION) As Object

        fDecodeActionExitEMG = Nothing

        '1. Comprobamos que el array existe
        If act.action Is Nothing Then Exit Function

        '2. Comprobamos la longitud correcta.
        If act.action.Length < 4 Then Exit Function

        '3. Damos la vuelta a cada par de bytes del array (para tratarlo mejor)
        Dim lgb As Integer
        For lgb = 0 To act.action.Length - 1 Step 2
            System.Array.Reverse(act.action, lgb, 2)
        Next lgb

        Dim ptrb As Integer
        Dim id, count As UShort
        ptrb = 0

        'id commando
        id = BitConverter.ToUInt16(act.action, ptrb) : ptrb += 2
        If (id <> ACTION_EXIT_EMG) Then Exit Function

        'count bytes
        count = BitConverter.ToUInt16(act.action, ptrb) : ptrb += 2
        ' Same rules as undo: type 1011 with no payload.
        If (count + 4 <> act.action.Length) Then Exit Function
        If (count <> 0) Then Exit Function

        Dim txt_info As String = My.Resources.StringResources.DesactivarEMG

        ' Preparamos la respuesta
        Dim res As New sT_Action_Exit_EMG
        res.id = act.id
        res.name = act.name
        res.desc = act.desc
        res.info = txt_info

        Return res

    End Function

    Private Shared Function fDecodeActionExecuteOtherActions(ByVal act As sT_ACTION) As Object

        fDecodeActionExecuteOtherActions = Nothing

        '1. Comprobamos que el array existe
        If act.action Is Nothing Then Exit Function

        '2. Comprobamos la longitud correcta.
        If act.action.Length < 6 Then Exit Function

        '3. Damos la vuelta a cada par de bytes del array (para tratarlo mejor)
        Dim lgb As Integer
        For lgb = 0 To act.action.Length - 1 Step 2
            System.Array.Reverse(act.action, lgb, 2)
        Next lgb

        'Variables usadas en la expresion
        Dim ptrb As Integer
        Dim id, count, v1 As UShort
        ptrb = 0

        'id commando
        id = BitConverter.ToUInt16(act.action, ptrb) : ptrb += 2
        If (id <> ACTION_EXECUTE_OTHER_ACTIONS) Then Exit Function

        'count bytes
        count = BitConverter.ToUInt16(act.action, ptrb) : ptrb += 2
        ' count must match the array length exactly. At least one 2-byte entry is then required.
        If (count + 4 <> act.action.Length) Then Exit Function

        'Min 1 action
        If (count < 2) Then Exit Function

        'Lista de acciones
        Dim v_acts As Byte()
        ' count / 2 is a Double in VB. count is even here, since an odd total length already threw
        ' in the swap, so count 6 gives a 3-entry array.
        ReDim v_acts(count / 2 - 1)

        Dim v As Integer
        For v = ptrb To act.action.Length - 1 Step 2
            v1 = BitConverter.ToUInt16(act.action, v)

            ' Si no cumple operador, salimos
            If ((v1 And ACTION_ITEM_TYPE_MASK) <> ACTION_ITEM_TYPE_ACTION) Then Exit Function

            ' Each word is an action reference: top nibble A, low 12 bits the action number, so
            ' A003 gives 3. CByte throws OverflowException for numbers above 255. Any word without
            ' the A nibble rejects the whole action.
            v_acts((v - ptrb) \ 2) = CByte(v1 And ACTION_ITEM_INDEX_MASK)
        Next

        Dim txt_info As String
        If (v_acts.Length > 1) Then
            txt_info = My.Resources.StringResources.EjecutarAcciones & " #"
            Dim act_id As Byte
            For Each act_id In v_acts
                txt_info = txt_info & act_id.ToString & ", #"
            Next
            ' Drops the trailing ", #" (3 characters), so "... #3, #12, #" ends as "... #3, #12".
            txt_info = txt_info.Substring(0, txt_info.Length - 3)
        Else
            txt_info = "Execute action #" & v_acts(0).ToString
        End If

        ' Preparamos la respuesta
        Dim res As New sT_Action_Execute_Other_Actions
        res.id = act.id
        res.name = act.name
        res.desc = act.desc
        res.info = txt_info
        res.actions = v_acts

        Return res

    End Function

    Private Shared Function fDecodeActionEvacZone(ByVal act As sT_ACTION) As Object

        fDecodeActionEvacZone = Nothing

        '1. Comprobamos que el array existe
        If act.action Is Nothing Then Exit Function

        '2. Comprobamos la longitud correcta.
        If act.action.Length < 8 Then Exit Function

        '3. Damos la vuelta a cada par de bytes del array (para tratarlo mejor)
        Dim lgb As Integer
        For lgb = 0 To act.action.Length - 1 Step 2
            System.Array.Reverse(act.action, lgb, 2)
        Next lgb

        'Variables usadas en la expresion
        Dim ptrb As Integer
        Dim enabled, id, count, v1 As UShort
        ptrb = 0

        'id commando
        id = BitConverter.ToUInt16(act.action, ptrb) : ptrb += 2
        If (id <> ACTION_EVAC_ZONE) Then Exit Function

        'count bytes
        count = BitConverter.ToUInt16(act.action, ptrb) : ptrb += 2
        If (count + 4 <> act.action.Length) Then Exit Function
        ' A count of at least 4 means the enable word plus at least one more word.
        If (count < 4) Then Exit Function

        'enable=1 ó disable=0 (pos=4, len=2)
        enabled = BitConverter.ToUInt16(act.action, ptrb) : ptrb += 2
        ' Only the low 12 bits may be set: any non-zero value means enabled, zero means disabled.
        If (enabled And ACTION_ITEM_TYPE_MASK) <> ACTION_ITEM_TYPE_VALUE Then Exit Function
        Dim evocated As Boolean
        If (enabled > 0) Then evocated = True Else evocated = False

        'Zonas a evocar (array de UShort)
        Dim v_zones() As UShort
        Dim v As Integer
        For v = ptrb To act.action.Length - 1 Step 2
            v1 = BitConverter.ToUInt16(act.action, v)

            ' Words whose top nibble is not 2 are skipped without rejecting the action. If none
            ' match, v_zones stays Nothing, the text gets no zone part, and res.zones is Nothing.
            If (v1 And ACTION_ITEM_TYPE_MASK) = ACTION_ITEM_TYPE_ZONE Then
                If v_zones Is Nothing Then
                    ReDim v_zones(0)
                Else
                    ReDim Preserve v_zones(v_zones.Length)
                End If
                v_zones(v_zones.Length - 1) = v1 And ACTION_ITEM_INDEX_MASK
            End If
        Next

        Dim txt_info As String

        If evocated Then
            txt_info = My.Resources.StringResources.IniEvacuarZona
        Else
            txt_info = My.Resources.StringResources.FinEvacuarZona
        End If

        If v_zones IsNot Nothing Then
            If (v_zones.Length > 1) Then
                txt_info = txt_info & " " & My.Resources.StringResources.enLasZonas & " #"
                Dim idz As UShort
                For Each idz In v_zones
                    ' Zone 0 is shown with the Todas text, even inside a list. Example: payload
                    ' 0001 2000 2005 reads as enabled, zones 0 and 5, giving "<IniEvacuarZona>
                    ' <enLasZonas> #<Todas>, #5".
                    If idz = 0 Then
                        txt_info = txt_info & My.Resources.StringResources.Todas & ", #"
                    Else
                        txt_info = txt_info & idz.ToString & ", #"
                    End If
                Next
                txt_info = txt_info.Substring(0, txt_info.Length - 3)
            Else
                If (v_zones(0) = 0) Then
                    txt_info = txt_info & " " & My.Resources.StringResources.enTodasLasZonas
                Else
                    txt_info = txt_info & " " & My.Resources.StringResources.enLaZona & " #" & v_zones(0).ToString
                End If
            End If
        End If

        ' Preparamos la respuesta
        Dim res As New sT_Action_Evac_Zone
        res.id = act.id
        res.name = act.name
        res.desc = act.desc
        res.info = txt_info
        res.enable = evocated
        res.zones = v_zones

        Return res

    End Function

    Private Shared Function fDecodeActionAlertZone(ByVal act As sT_ACTION) As Object

        fDecodeActionAlertZone = Nothing

        '1. Comprobamos que el array existe
        If act.action Is Nothing Then Exit Function

        '2. Comprobamos la longitud correcta.
        If act.action.Length < 8 Then Exit Function

        '3. Damos la vuelta a cada par de bytes del array (para tratarlo mejor)
        Dim lgb As Integer
        For lgb = 0 To act.action.Length - 1 Step 2
            System.Array.Reverse(act.action, lgb, 2)
        Next lgb

        'Variables usadas en la expresion
        Dim ptrb As Integer
        Dim enabled, id, count, v1 As UShort
        ptrb = 0

        'id commando
        id = BitConverter.ToUInt16(act.action, ptrb) : ptrb += 2
        If (id <> ACTION_ALERT_ZONE) Then Exit Function

        'count bytes
        count = BitConverter.ToUInt16(act.action, ptrb) : ptrb += 2
        If (count + 4 <> act.action.Length) Then Exit Function
        If (count < 4) Then Exit Function

        'enable=1 ó disable=0 (pos=4, len=2)
        enabled = BitConverter.ToUInt16(act.action, ptrb) : ptrb += 2
        If (enabled And ACTION_ITEM_TYPE_MASK) <> ACTION_ITEM_TYPE_VALUE Then Exit Function
        Dim alerted As Boolean
        If (enabled > 0) Then alerted = True Else alerted = False

        'Zonas a evocar (array de UShort)
        Dim v_zones() As UShort
        Dim v As Integer
        For v = ptrb To act.action.Length - 1 Step 2
            v1 = BitConverter.ToUInt16(act.action, v)

            If (v1 And ACTION_ITEM_TYPE_MASK) = ACTION_ITEM_TYPE_ZONE Then
                If v_zones Is Nothing Then
                    ReDim v_zones(0)
                Else
                    ReDim Preserve v_zones(v_zones.Length)
                End If
                v_zones(v_zones.Length - 1) = v1 And ACTION_ITEM_INDEX_MASK
            End If
        Next

        Dim txt_info As String

        If alerted Then
            txt_info = My.Resources.StringResources.IniAlertarZona
        Else
            txt_info = My.Resources.StringResources.FinAlertarZona
        End If

        If v_zones IsNot Nothing Then
            If (v_zones.Length > 1) Then
                txt_info = txt_info & " " & My.Resources.StringResources.enLasZonas & " #"
                Dim idz As UShort
                For Each idz In v_zones
                    If idz = 0 Then
                        txt_info = txt_info & My.Resources.StringResources.Todas & ", #"
                    Else
                        txt_info = txt_info & idz.ToString & ", #"
                    End If
                Next
                txt_info = txt_info.Substring(0, txt_info.Length - 3)
            Else
                If (v_zones(0) = 0) Then
                    txt_info = txt_info & " " & My.Resources.StringResources.enTodasLasZonas
                Else
                    txt_info = txt_info & " " & My.Resources.StringResources.enLaZona & " #" & v_zones(0).ToString
                End If
            End If
        End If

        ' Preparamos la respuesta
        Dim res As New sT_Action_Alert_Zone
        res.id = act.id
        res.name = act.name
        res.desc = act.desc
        res.info = txt_info
        res.enable = alerted
        res.zones = v_zones

        Return res

    End Function

    Private Shared Function fDecodeActionSetZoneEMG(ByVal act As sT_ACTION) As Object

        fDecodeActionSetZoneEMG = Nothing

        '1. Comprobamos que el array existe
        If act.action Is Nothing Then Exit Function

        '2. Comprobamos la longitud correcta.
        If act.action.Length < 8 Then Exit Function

        '3. Damos la vuelta a cada par de bytes del array (para tratarlo mejor)
        Dim lgb As Integer
        For lgb = 0 To act.action.Length - 1 Step 2
            System.Array.Reverse(act.action, lgb, 2)
        Next lgb

        'Variables usadas en la expresion
        Dim ptrb As Integer
        Dim enabled, id, count, v1 As UShort
        ptrb = 0

        'id commando
        id = BitConverter.ToUInt16(act.action, ptrb) : ptrb += 2
        If (id <> ACTION_SET_ZONE_EMG) Then Exit Function

        'count bytes
        count = BitConverter.ToUInt16(act.action, ptrb) : ptrb += 2
        If (count + 4 <> act.action.Length) Then Exit Function
        If (count < 4) Then Exit Function

        'enable=1 ó disable=0 (pos=4, len=2)
        enabled = BitConverter.ToUInt16(act.action, ptrb) : ptrb += 2
        If (enabled And ACTION_ITEM_TYPE_MASK) <> ACTION_ITEM_TYPE_VALUE Then Exit Function
        Dim set_emg As Boolean
        If (enabled > 0) Then set_emg = True Else set_emg = False

        'Zonas a evocar (array de UShort)
        Dim v_zones() As UShort
        Dim v As Integer
        For v = ptrb To act.action.Length - 1 Step 2
            v1 = BitConverter.ToUInt16(act.action, v)

            If (v1 And ACTION_ITEM_TYPE_MASK) = ACTION_ITEM_TYPE_ZONE Then
                If v_zones Is Nothing Then
                    ReDim v_zones(0)
                Else
                    ReDim Preserve v_zones(v_zones.Length)
                End If
                v_zones(v_zones.Length - 1) = v1 And ACTION_ITEM_INDEX_MASK
            End If
        Next

        Dim txt_info As String

        If set_emg Then
            txt_info = My.Resources.StringResources.ActivarEMGZona
        Else
            txt_info = My.Resources.StringResources.DesactivarEMGZona
        End If

        If v_zones IsNot Nothing Then
            If (v_zones.Length > 1) Then
                txt_info = txt_info & " " & My.Resources.StringResources.enLasZonas & " #"
                Dim idz As UShort
                For Each idz In v_zones
                    If idz = 0 Then
                        txt_info = txt_info & My.Resources.StringResources.Todas & ", #"
                    Else
                        txt_info = txt_info & idz.ToString & ", #"
                    End If
                Next
                txt_info = txt_info.Substring(0, txt_info.Length - 3)
            Else
                If (v_zones(0) = 0) Then
                    txt_info = txt_info & " " & My.Resources.StringResources.enTodasLasZonas
                Else
                    txt_info = txt_info & " " & My.Resources.StringResources.enLaZona & " #" & v_zones(0).ToString
                End If
            End If
        End If

        ' Preparamos la respuesta
        Dim res As New sT_Action_Set_Zone_EMG
        res.id = act.id
        res.name = act.name
        res.desc = act.desc
        res.info = txt_info
        res.enable = set_emg
        res.zones = v_zones

        Return res

    End Function

    '----------------------------------------------------------------------------------------------------------
    ' VALIDADORES DE EXPRESIONES DE TRIGGERS Y ACCIONES
    '----------------------------------------------------------------------------------------------------------

    Private Function fCheckValidTriggerCode(ByVal trigCode As String, Optional ByVal forVA As Boolean = False) As Boolean

        fCheckValidTriggerCode = False

        If trigCode Is Nothing Then Exit Function
        If (trigCode.Length <> 1) And (trigCode.Length <> 3) Then Exit Function

        ' A letter followed by "XX" stands for the letter alone and is checked as a one-character
        ' code. So "GXX" skips the number limits that "G25" has to pass.
        If trigCode.Length = 3 AndAlso (trigCode.Chars(1) = "X" And trigCode.Chars(2) = "X") Then trigCode = trigCode.Substring(0, 1)

        If trigCode.Length = 1 Then
            If forVA Then
                Return (validTriggersVA.IndexOf(trigCode.Chars(0)) >= 0)
            Else
                Return (validTriggersPA.IndexOf(trigCode.Chars(0)) >= 0)
            End If
        Else
            ' Both characters after the letter must be digits, so the number runs from 00 to 99.
            If (validNums.IndexOf(trigCode.Chars(1)) < 0) Or (validNums.IndexOf(trigCode.Chars(2)) < 0) Then Exit Function

            If forVA Then
                If (validTriggersVA.IndexOf(trigCode.Chars(0)) < 0) Then Exit Function
                Dim v As Integer = Convert.ToInt32(trigCode.Substring(1, 2))
                If (trigCode.Chars(0) = TRIGGER_TYPE_GPIO) Then
                    If v < TRIGGER_GPIO_ECI_OFFSET Then Exit Function
                ElseIf (trigCode.Chars(0) = TRIGGER_TYPE_EVENT) Then
                    If neo.events.eInstalled Is Nothing Then Exit Function
                    If v < 1 Or neo.events.eInstalled.Length < v Then Exit Function
                    ' The event number is one-based: E05 looks at eInstalled(4), which must have
                    ' its vaEvent flag set.
                    If Not neo.events.eInstalled(v - 1).vaEvent Then Exit Function
                ElseIf (trigCode.Chars(0) = TRIGGER_TYPE_CONDITION) Then
                    If neo.events.cInstalled Is Nothing Then Exit Function
                    If v < 1 Or neo.events.cInstalled.Length < v Then Exit Function
                    If Not fCheckValidTriggersInCondition(neo.events.cInstalled(v - 1).expr, True) Then Exit Function
                End If
                Return True
            Else
                ' For PA only the letter is checked; the number is not matched against anything
                ' installed.
                Return (validTriggersPA.IndexOf(trigCode.Chars(0)) >= 0)
            End If
        End If

    End Function

    Private Function fCheckValidTriggersInCondition(ByVal condition As String, Optional ByVal forVA As Boolean = False, Optional ByVal depth As Integer = 0) As Boolean

        fCheckValidTriggersInCondition = False

        Dim pos, code_val As Integer
        Dim trig_code As String
        ' This local hides the class field neo. fCheckValidTriggerCode reads the field instead of
        ' foGetWorkingNeoObject().
        Dim neo As NEO240EN.sNEO240EN_NEO_CONFIG = foGetWorkingNeoObject()

        If condition Is Nothing Then Exit Function
        If (condition.Length < 3) Then Exit Function

        ' When no triggers are installed, every condition fails, even one with no trigger codes in
        ' it.
        If neo.events.tInstalled Is Nothing Then Exit Function
        If neo.events.tInstalled.Length = 0 Then Exit Function

        For Each chack As Char In validTriggersPA
            ' Every occurrence of a listed letter is taken as the start of a three-character code.
            ' Matching is case-sensitive, so R and r, A and a, E and e are different triggers.
            ' Letters not in validTriggersPA are ignored by this check.
            Do While condition.IndexOf(chack) >= 0
                'Primero buscamos todos los GIDTEUR triggers
                pos = condition.IndexOf(chack)
                ' A letter within the last two characters has no room for two digits, and that
                ' rejects the whole condition.
                If pos + 2 >= condition.Length Then Exit Function
                trig_code = condition.Substring(pos, 3)
                'Lo sustituimos por una X dentro de la condition para que no de error al buscar el siguiente
                condition = condition.Replace(trig_code, "X")

                'Comprobamos configN y numN del codigo a buscar
                If (validNums.IndexOf(trig_code.Chars(1)) < 0) Or (validNums.IndexOf(trig_code.Chars(2)) < 0) Then Exit Function

                'Buscamos si el trigger esta instalado
                Dim fou As Boolean = False
                Dim trig As NEO240EN.sT_TRIGGER
                For Each trig In neo.events.tInstalled
                    ' The three-character code must equal an installed trigger code exactly.
                    If trig.code = trig_code Then
                        fou = True
                        Exit For
                    End If
                Next
                If Not fou Then Exit Function

                ' The installed-trigger check above applies in both modes. VA mode adds the letter
                ' and number limits below.
                If forVA Then
                    'Comprobamos la primera letra del código
                    If (validTriggersVA.IndexOf(chack) < 0) Then Exit Function
                    ' Ahora el resto de caracteres. Sabemos que son dos números y la validacion es diferente para cada caso,
                    ' (ver conditions.txt)
                    'Miramos al valor del valor de trigger para comprobar que es válido,
                    code_val = Convert.ToInt32(trig_code.Substring(1, 2))
                    'La validación de los triggers de la condición es igual que para las acciones EXECUTE CONDITION y la del trigger
                    'de las acciones CONTROL TIMER y control COUNTER. Miramos las restricciones en el caso de G, C y E
                    'En Estos casos no valen como trigger los números menores que 20.
                    If chack = TRIGGER_TYPE_GPIO Then
                        ' Si es menor de 20, finalizamos
                        If (code_val < TRIGGER_GPIO_ECI_OFFSET) Then Exit Function
                        'En el caso de los eventos EXTERNOS, para que puedan ser incluidos en la condición de la acción,
                        'deben estar seleccionados para VA en la configuración del evento.
                    ElseIf chack = TRIGGER_TYPE_EVENT Then
                        If (neo.events.eInstalled Is Nothing) Then Exit Function
                        If (code_val < 1 Or neo.events.eInstalled.Length < code_val) Then Exit Function
                        ' code_val is one-based: E03 reads eInstalled(2).
                        If (Not neo.events.eInstalled(code_val - 1).vaEvent) Then Exit Function
                    ElseIf chack = TRIGGER_TYPE_CONDITION Then
                        If (neo.events.cInstalled Is Nothing) Then Exit Function
                        If (code_val < 1 Or neo.events.cInstalled.Length < code_val) Then Exit Function
                        ' A C code is valid for VA only if every trigger in that condition's own
                        ' expression is also valid for VA. This is checked by recursion; a chain
                        ' deeper than the installed conditions loops back on itself and fails.
                        If depth >= neo.events.cInstalled.Length Then Exit Function
                        If Not fCheckValidTriggersInCondition(neo.events.cInstalled(code_val - 1).expr, True, depth + 1) Then Exit Function
                    End If
                End If
            Loop
        Next
        Return True

    End Function

    Private Function fCheckActionIsForVAOnly(ByVal actId As UShort, Optional ByVal depth As Integer = 0) As Boolean

        Dim neo As NEO240EN.sNEO240EN_NEO_CONFIG = foGetWorkingNeoObject()

        fCheckActionIsForVAOnly = False
        'Comprobaciones preliminares
        'Tiene que haber programadas acciones
        If (neo.events.aInstalled Is Nothing) Then Exit Function

        'Rango valido
        If (actId < 1) Or (actId > neo.events.aInstalled.Length) Then Exit Function
        ' A chain of referenced actions deeper than the installed actions loops back on itself.
        If depth > neo.events.aInstalled.Length Then Exit Function

        Return fCheckActionIsForVAOnly(neo.events.aInstalled(actId - 1).action, depth)

    End Function

    Private Function fCheckActionIsForVAOnly(ByVal actExpr As Byte(), Optional ByVal depth As Integer = 0) As Boolean

        Dim neo As NEO240EN.sNEO240EN_NEO_CONFIG = foGetWorkingNeoObject()

        fCheckActionIsForVAOnly = False
        'Comprobaciones preliminares
        If actExpr Is Nothing Then Exit Function
        If actExpr.Length < 4 Then Exit Function

        'Analizamos si cuando ejecuta la accion cumple las restricciones.
        Dim wordBytes(1) As Byte
        ' The type is read from a copy, so, unlike the decoders, this leaves actExpr in its stored
        ' byte order.
        Array.Copy(actExpr, wordBytes, 2)
        Array.Reverse(wordBytes)
        Dim actType As UShort = BitConverter.ToUInt16(wordBytes, 0)


        Select Case actType
            ' Types 1010 to 1015 return True at once. 1009 and any type not listed fall through to
            ' False.
            Case ACTION_ENTER_EMG, ACTION_EXIT_EMG, ACTION_SEND_RS485_VA_CMD, ACTION_EVAC_ZONE, ACTION_ALERT_ZONE, ACTION_SET_ZONE_EMG
                'No pasa nada
                Return True
                ' EXECUTE OTHER ACTIONS
            Case ACTION_EXECUTE_OTHER_ACTIONS
                Dim x As UShort
                ' Entries run from byte 4 to the end; the count field is not read. Words without
                ' the A nibble are skipped, and the result is True as soon as one referenced
                ' action qualifies.
                For x = 4US To actExpr.Length - 1 Step 2
                    Array.Copy(actExpr, x, wordBytes, 0, 2)
                    Array.Reverse(wordBytes)
                    actType = BitConverter.ToUInt16(wordBytes, 0)
                    If (actType And ACTION_ITEM_TYPE_MASK) = ACTION_ITEM_TYPE_ACTION Then
                        actType = actType And ACTION_ITEM_INDEX_MASK

                        ' actType is a UShort here, so this calls the overload that looks up
                        ' action number actType, not the byte-array one. The referenced stored
                        ' action is checked in turn.
                        If fCheckActionIsForVAOnly(actType, depth + 1) Then
                            Return True
                        End If
                    End If
                Next
        End Select

        Return False

    End Function

    Private Function fCheckValidActionExpresion(ByVal action As Byte()) As Boolean

        Dim ptr As UShort = 0
        Dim wordBytes(1) As Byte
        Dim itemType As UShort
        Dim itemIndex As UShort
        Dim msgIdText As String
        Dim cond As Boolean = True

        Dim neo As NEO240EN.sNEO240EN_NEO_CONFIG = foGetWorkingNeoObject()

        'Comprobaciones preliminares
        If action Is Nothing Then Return False
        If action.Length < 4 Then Return False

        'Leems los bytes 1 y 2
        Array.Copy(action, ptr, wordBytes, 0, 2) : ptr += 2
        Array.Reverse(wordBytes)
        Dim actType As UShort = BitConverter.ToUInt16(wordBytes, 0)

        'Leems los bytes 3 y 4
        Array.Copy(action, ptr, wordBytes, 0, 2) : ptr += 2
        Array.Reverse(wordBytes)
        Dim count As UShort = BitConverter.ToUInt16(wordBytes, 0)

        ' Every type must first satisfy count + 4 = length; the type's own rules apply only after
        ' that.
        If (count + 4 <> action.Length) Then
            cond = False
        Else
            Select Case actType
                Case ACTION_SET_ROUTE
                    'Modify output te exige estar programado con la Action Parameters
                    If (count < 4) Then
                        cond = False
                    Else
                        'ON/PULSE/OFF/SYSTEM (pos=4, len=2)
                        Array.Copy(action, 4, wordBytes, 0, 2) : ptr += 2
                        Array.Reverse(wordBytes)
                        itemType = BitConverter.ToUInt16(wordBytes, 0)
                        itemIndex = itemType And ACTION_ITEM_INDEX_MASK
                        itemType = itemType And ACTION_ITEM_TYPE_MASK

                        ' count of at least 4 means the first parameter plus at least one more
                        ' word. The first must have top nibble 1, and every later word top nibble
                        ' 2.
                        If (itemType <> ACTION_ITEM_TYPE_SOURCE) Then cond = False

                        If cond Then
                            For x As UShort = 6 To action.Length - 1 Step 2
                                Array.Copy(action, x, wordBytes, 0, 2)
                                Array.Reverse(wordBytes)
                                itemType = BitConverter.ToUInt16(wordBytes, 0)
                                itemIndex = itemType And ACTION_ITEM_INDEX_MASK
                                itemType = itemType And ACTION_ITEM_TYPE_MASK

                                'Si el bit indica rutas...Ruta de 0 a 4095 permitida
                                If (itemType <> ACTION_ITEM_TYPE_ZONE) Then
                                    ' SI no es un parametro valido salimos, no vale !!!
                                    cond = False : Exit For
                                End If
                            Next
                        End If
                    End If
                Case ACTION_SET_VOLUME, ACTION_SET_VOLUME_INCR, ACTION_SET_MUTE
                    'Modify output te exige estar programado con la Action Parameters
                    If (count < 4) Then
                        cond = False
                    Else

                        'ON/PULSE/OFF/SYSTEM (pos=4, len=2)
                        Array.Copy(action, 4, wordBytes, 0, 2) : ptr += 2
                        Array.Reverse(wordBytes)
                        itemType = BitConverter.ToUInt16(wordBytes, 0)
                        itemIndex = itemType And ACTION_ITEM_INDEX_MASK
                        itemType = itemType And ACTION_ITEM_TYPE_MASK

                        'Found "ON" or "PULSE" 
                        If itemType <> ACTION_ITEM_TYPE_VALUE And itemType <> ACTION_ITEM_TYPE_VALUE_NEG Then cond = False
                        If cond Then
                            For x As UShort = 6 To action.Length - 1 Step 2
                                Array.Copy(action, x, wordBytes, 0, 2)
                                Array.Reverse(wordBytes)
                                itemType = BitConverter.ToUInt16(wordBytes, 0)
                                itemIndex = itemType And ACTION_ITEM_INDEX_MASK
                                itemType = itemType And ACTION_ITEM_TYPE_MASK

                                'Si el bit indica rutas...Ruta de 0 a 4095 permitida
                                If itemType <> ACTION_ITEM_TYPE_SOURCE And itemType <> ACTION_ITEM_TYPE_ZONE Then
                                    ' SI no es un parametro valido salimos, no vale !!!
                                    cond = False : Exit For
                                End If
                            Next
                        End If
                    End If
                Case ACTION_SEND_RS485_PA_CMD, ACTION_SEND_RS485_VA_CMD
                    ' A length of at least 5 means at least one byte after the header; nothing
                    ' else is checked.
                    If action.Length < 5 Then cond = False

                Case ACTION_SEND_UDP_CMD
                    'Debe venir con todos los parámetros que le tiene configurados en la pantalla de programación de la acción.
                    If action.Length < 11 Then cond = False
                Case ACTION_SET_GPIO
                    'Modify output te exige estar programado con la Action Parameters
                    If count < 4 Then
                        cond = False
                    Else
                        'ON/OFF/SYSTEM (pos=4, len=2)
                        Array.Copy(action, 4, wordBytes, 0, 2) : ptr += 2
                        Array.Reverse(wordBytes)
                        itemType = BitConverter.ToUInt16(wordBytes, 0)
                        itemIndex = itemType And ACTION_ITEM_INDEX_MASK
                        itemType = itemType And ACTION_ITEM_TYPE_MASK


                        'Found "ON"
                        If itemType <> ACTION_ITEM_TYPE_VALUE Then cond = False

                        If cond Then
                            For x As UShort = 6 To action.Length - 1 Step 2
                                Array.Copy(action, x, wordBytes, 0, 2)
                                Array.Reverse(wordBytes)
                                itemType = BitConverter.ToUInt16(wordBytes, 0)
                                itemIndex = itemType And ACTION_ITEM_INDEX_MASK
                                itemType = itemType And ACTION_ITEM_TYPE_MASK

                                'Si el bit indica rutas...Ruta de 0 a 4095 permitida
                                If itemType <> ACTION_ITEM_TYPE_GPIO Then
                                    ' SI no es un parametro valido salimos, no vale !!!
                                    cond = False : Exit For
                                End If
                            Next
                        End If
                    End If
                Case ACTION_PLAY_MSG
                    'En el caso de "Send event to MI" 1007 debe ser AL o EM o números, por ejemplo la entrada analógica 05
                    If action.Length <> 8 AndAlso action.Length <> 10 Then
                        cond = False
                    Else
                        Array.Copy(action, 4, wordBytes, 0, 2)
                        ' These two bytes are not swapped and are read as ASCII text, so 30 35
                        ' gives "05". Only "EM", "AL" or two digits pass; the bytes after them are
                        ' not checked.
                        msgIdText = System.Text.Encoding.ASCII.GetString(wordBytes)

                        If msgIdText.Length <> 2 Then
                            cond = False
                        Else

                            If msgIdText <> "EM" AndAlso msgIdText <> "AL" AndAlso _
                                ((validNums.IndexOf(msgIdText(0)) < 0) Or (validNums.IndexOf(msgIdText(1)) < 0)) Then

                                cond = False
                            End If

                        End If

                    End If
                Case ACTION_DELAY
                    'En un SET NETWORK solo se puede configurar mut y vol

                    ' Si no tiene la lóngitud minima, salimos
                    If count < 6 Then
                        cond = False
                    Else
                        ' Ahora miramos los parámetros
                        For x As UShort = 4US To action.Length - 1 Step 2

                            Array.Copy(action, x, wordBytes, 0, 2)
                            Array.Reverse(wordBytes)
                            itemType = BitConverter.ToUInt16(wordBytes, 0)
                            itemIndex = itemType And ACTION_ITEM_INDEX_MASK
                            itemType = itemType And ACTION_ITEM_TYPE_MASK

                            If itemType <> ACTION_ITEM_TYPE_VALUE Then
                                cond = False
                                Exit For
                            End If
                        Next
                    End If

                Case ACTION_UNDO_CHANGES
                    'UNDO CHANGES
                    cond = True
                Case ACTION_ENTER_EMG, ACTION_EXIT_EMG
                    '(1010)ENTER EMERGENCY / (1011)EXIT EMERGENCY
                    cond = True
                    'EXECUTE OTHER ACTIONS
                Case ACTION_EXECUTE_OTHER_ACTIONS
                    'Al menos debe tener una linea condicional
                    If (count < 2) Then
                        cond = False
                    ElseIf (neo.events.aInstalled Is Nothing) Then
                        cond = False
                    Else
                        For x As UShort = 4US To action.Length - 1 Step 2
                            Array.Copy(action, x, wordBytes, 0, 2)
                            Array.Reverse(wordBytes)
                            itemType = BitConverter.ToUInt16(wordBytes, 0)
                            itemIndex = itemType And ACTION_ITEM_INDEX_MASK
                            itemType = itemType And ACTION_ITEM_TYPE_MASK
                            ' Besides the A nibble, each number must name an installed action,
                            ' from 1 to aInstalled.Length.
                            If itemType <> ACTION_ITEM_TYPE_ACTION Or itemIndex < 1 Or itemIndex > neo.events.aInstalled.Length Then
                                cond = False
                                Exit For
                            End If
                        Next
                    End If
                Case ACTION_EVAC_ZONE, ACTION_ALERT_ZONE
                    'Comprobacion Extra. Obligatorio Zones y Enable/Disable
                    If (count < 4) Then
                        cond = False
                    Else

                        ' Enable/Disable (pos=4, len=2)
                        Array.Copy(action, 4, wordBytes, 0, 2) : ptr += 2
                        Array.Reverse(wordBytes)
                        itemType = BitConverter.ToUInt16(wordBytes, 0)
                        itemIndex = itemType And ACTION_ITEM_INDEX_MASK
                        itemType = itemType And ACTION_ITEM_TYPE_MASK

                        ' The enable word must have top nibble 0 or F, and each zone word top
                        ' nibble 2.
                        If itemType <> ACTION_ITEM_TYPE_VALUE And itemType <> ACTION_ITEM_TYPE_VALUE_NEG Then
                            cond = False
                        End If
                        If cond Then
                            For x As UShort = 6US To action.Length - 1 Step 2
                                Array.Copy(action, x, wordBytes, 0, 2)
                                Array.Reverse(wordBytes)
                                itemType = BitConverter.ToUInt16(wordBytes, 0)
                                itemIndex = itemType And ACTION_ITEM_INDEX_MASK
                                itemType = itemType And ACTION_ITEM_TYPE_MASK

                                'Si el bit indica rutas...Ruta de 0 a 4095 permitida
                                If itemType <> ACTION_ITEM_TYPE_ZONE Then
                                    ' SI no es un parametro valido salimos, no vale !!!
                                    cond = False : Exit For
                                End If
                            Next
                        End If
                    End If

                Case ACTION_SET_ZONE_EMG
                    'Comprobacion Extra. Obligatorio Zones y Enable/Disable
                    If (count < 4) Then
                        cond = False
                    Else

                        'ACTIVAR/DESACTIVAR EMERGENCIA ZONA (pos=4, len=2)
                        Array.Copy(action, 4, wordBytes, 0, 2) : ptr += 2
                        Array.Reverse(wordBytes)
                        itemType = BitConverter.ToUInt16(wordBytes, 0)
                        itemIndex = itemType And ACTION_ITEM_INDEX_MASK
                        itemType = itemType And ACTION_ITEM_TYPE_MASK

                        ' Same rules as types 1013 and 1014.
                        If itemType <> ACTION_ITEM_TYPE_VALUE And itemType <> ACTION_ITEM_TYPE_VALUE_NEG Then
                            cond = False
                        End If
                        If cond Then
                            For x As UShort = 6US To action.Length - 1 Step 2
                                Array.Copy(action, x, wordBytes, 0, 2)
                                Array.Reverse(wordBytes)
                                itemType = BitConverter.ToUInt16(wordBytes, 0)
                                itemIndex = itemType And ACTION_ITEM_INDEX_MASK
                                itemType = itemType And ACTION_ITEM_TYPE_MASK

                                'Si el bit indica rutas...Ruta de 0 a 4095 permitida
                                If itemType <> ACTION_ITEM_TYPE_ZONE Then
                                    ' SI no es un parametro valido salimos, no vale !!!
                                    cond = False : Exit For
                                End If
                            Next
                        End If
                    End If
                ' Any type not listed above is rejected.
                Case Else
                    cond = False
            End Select
        End If
        Return cond

    End Function

End Class
