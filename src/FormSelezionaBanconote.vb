''' <summary>
''' Lets the user choose which banknote descriptions stay selected in each "banco" column of the
''' public banconote array, and reports the outcome through codice_ritorno. The caller fills
''' banconote before showing the form. Load builds a checkbox tree with one node per enabled entry,
''' sorted by description, and stores each entry's node position in indiceBanconotaNodo.
''' NodeMouseClick keeps parent and child check marks consistent. ButtonOk copies the node check
''' marks back into flagCheckedByUser, and it keeps the form open while any banco that has enabled
''' entries has none checked.
''' </summary>
Public Class FormSelezionaBanconote
    ''' <summary>
    ''' Load sets this to CHIUSO, so closing the window without pressing either button leaves that
    ''' value.
    ''' </summary>
    Public codice_ritorno As Integer           '0-OK  1-ANNULLA
    Structure tBanconote
        Dim flagEnableCheckBox As Boolean   'Enable=True/Disable=False
        Dim sDescrizione As String       'stringa Descrizione
        Dim flagCheckedByUser As Boolean  'checked dall'utente
        Dim indiceBanconotaNodo As Integer 'indice del nodo
    End Structure

    ''' <summary>
    ''' The caller fills this array before the form loads. Load resets indiceBanconotaNodo, and
    ''' ButtonOk overwrites flagCheckedByUser for every entry.
    ''' </summary>
    Public banconote(,) As tBanconote '(banconota,banco)

    ''' <summary>
    ''' Holds the number of enabled entries per banco, as computed in Load. ButtonOk uses it to tell
    ''' a banco that had nothing to choose from apart from one where the user cleared every mark.
    ''' </summary>
    Private count_banconote() As Integer  'banconote per banco
    ''' <summary>
    ''' For each banco, holds the nodes indexed by sorted position, which is the index an entry's
    ''' indiceBanconotaNodo points to.
    ''' </summary>
    Private nodi_banconote()() As TreeNode
    '------------------------------

    Private Sub FormSelezionaBanconote_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        On Error Resume Next

        'valori di default
        codice_ritorno = CODICI_RETURN_FORM_SELEZIONA_BANCONOTE.CHIUSO  'chiuso
        Me.Text = Traduci(FRASI.AGGIORNAMENTO_BANCONOTE, OPZIONI_TRADUCI_FRASE.AS_IT_IS)


        'creo la lista delle banconote
        Dim banco(1) As TreeNode
        TreeView1.Nodes.Clear()

        ReDim count_banconote(UBound(banconote, 2))
        ReDim nodi_banconote(UBound(banconote, 2))

        'aggiunta banconote: in ogni banco metto tutte le descrizioni presenti
        Dim i As Integer
        Dim ie As Integer
        Dim j As Integer

        ' This first pass counts the enabled entries per banco. The second loop resets each count
        ' to zero and counts again while it collects the descriptions.
        For i = 0 To UBound(banconote, 2)
            count_banconote(i) = 0

            For j = 0 To UBound(banconote, 1)
                banconote(j, i).indiceBanconotaNodo = -1

                If banconote(j, i).flagEnableCheckBox Then
                    count_banconote(i) += 1
                End If
            Next
        Next

        For ie = 0 To UBound(banconote, 2)
            'inizializzo l'array di banconote
            count_banconote(ie) = 0
            banco(ie) = New TreeNode

            banco(ie).Nodes.Clear()
            banco(ie).Checked = False

            'ricerco le stringhe di banconote distinte
            Dim descrizioni() As String = Nothing
            For k = 0 To UBound(banconote, 1)
                banconote(k, ie).indiceBanconotaNodo = -1
                If banconote(k, ie).flagEnableCheckBox Then
                    ' The array grows by one slot per enabled entry, so repeated descriptions are
                    ' kept. For example, enabled entries "50", "10" and "50" give three strings
                    ' and a count of 3.
                    ReDim Preserve descrizioni(count_banconote(ie))
                    descrizioni(count_banconote(ie)) = banconote(k, ie).sDescrizione
                    count_banconote(ie) += 1
                End If
            Next

            'inserisco le banconote ordinate
            If count_banconote(ie) > 0 Then
                ' Sorting compares the descriptions as text, not as amounts, so "100" sorts before
                ' "20".
                Array.Sort(descrizioni)
                ' Each sorted position x becomes node x. With "10", "50", "50", the first "50"
                ' entry is linked at x=1, and x=2 goes to the second "50" because the first one
                ' already holds an index of 0 or more.
                For x = 0 To UBound(descrizioni)
                    'ricerco la stringa di banconota distinta nodo
                    For w = 0 To UBound(banconote, 1)
                        If banconote(w, ie).flagEnableCheckBox Then
                            If banconote(w, ie).sDescrizione = descrizioni(x) AndAlso banconote(w, ie).indiceBanconotaNodo < 0 Then
                                'inserisco la banconota nel banco
                                ReDim Preserve nodi_banconote(ie)(x)
                                nodi_banconote(ie)(x) = New TreeNode
                                nodi_banconote(ie)(x).Text = banconote(w, ie).sDescrizione
                                nodi_banconote(ie)(x).Checked = banconote(w, ie).flagCheckedByUser
                                banco(ie).Nodes.Add(nodi_banconote(ie)(x))
                                ' The banco node starts checked as soon as it has any child,
                                ' whatever the children's own flags are.
                                banco(ie).Checked = True

                                banconote(w, ie).indiceBanconotaNodo = x
                                ' The first enabled entry with this text not yet linked takes the
                                ' node, so entries repeating a description get one node each.
                                Exit For
                            End If
                        End If
                    Next
                Next
            End If

        Next

        ' When a second banco has enabled entries, a root node gets both bancos as children,
        ' giving levels 0, 1 and 2. Otherwise banco(0) is itself the root, and its banknotes sit
        ' at level 1.
        If count_banconote(1) > 0 Then
            TreeView1.Nodes.Add(Traduci(FRASI.BANCONOTE, OPZIONI_TRADUCI_FRASE.AS_IT_IS))
            TreeView1.Nodes(0).Checked = True
            banco(0).Text = Traduci(FRASI.BANCONOTE_LSEL, OPZIONI_TRADUCI_FRASE.AS_IT_IS)
            banco(1).Text = Traduci(FRASI.BANCONOTE_HSEL, OPZIONI_TRADUCI_FRASE.AS_IT_IS)
            TreeView1.Nodes(0).Nodes.Add(banco(0))
            TreeView1.Nodes(0).Nodes.Add(banco(1))
        Else
            banco(0).Text = Traduci(FRASI.BANCONOTE, OPZIONI_TRADUCI_FRASE.AS_IT_IS)
            TreeView1.Nodes.Add(banco(0))
        End If

        'traduzione
        ButtonAnnulla.Text = Traduci(FRASI.ANNULLA, OPZIONI_TRADUCI_FRASE.AS_IT_IS)
        ButtonOk.Text = Traduci(FRASI.OK, OPZIONI_TRADUCI_FRASE.AS_IT_IS)
        Me.Text = Traduci(FRASI.AGGIORNAMENTO_BANCONOTE, OPZIONI_TRADUCI_FRASE.AS_IT_IS)
        LabelInfo.Text = Traduci(FRASI.SELEZIONA_BANCONOTE, OPZIONI_TRADUCI_FRASE.AS_IT_IS)

        'Expand
        TreeView1.ExpandAll()
        Return


    End Sub

    Private Sub TreeView1_NodeMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles TreeView1.NodeMouseClick
        On Error Resume Next

        TreeView1.Enabled = False
        If e.Node.Checked Then
            ' Clears the red background left by a refused OK, but only once the clicked node is
            ' checked.
            TreeView1.BackColor = Color.White
        End If


        ' Levels follow the tree built in Load. With a single banco, Case 0 handles the banco root
        ' and Case 1 handles its banknotes: their child loop finds nothing, and the root is then
        ' recomputed from them.
        Select Case e.Node.Level
            Case 0 'Tutti
                For Each node As TreeNode In e.Node.Nodes
                    node.Checked = e.Node.Checked

                    For Each node1 As TreeNode In node.Nodes
                        node1.Checked = node.Checked
                    Next

                Next

            Case 1 'Banco0 o Banco1
                'aggiorno le direct banconote
                For Each node As TreeNode In e.Node.Nodes
                    node.Checked = e.Node.Checked
                Next

                'aggiorno Tutti
                TreeView1.Nodes(0).Checked = True
                For Each node1 As TreeNode In TreeView1.Nodes(0).Nodes
                    If Not node1.Checked Then
                        TreeView1.Nodes(0).Checked = False
                        Exit For
                    End If
                Next
            Case 2
                'banconote
                'aggiorno il banco e tutti
                TreeView1.Nodes(0).Checked = True
                For Each node As TreeNode In TreeView1.Nodes(0).Nodes
                    node.Checked = True
                    For Each node1 As TreeNode In node.Nodes
                        If Not node1.Checked Then
                            node.Checked = False
                            Exit For
                        End If
                    Next

                    If Not node.Checked Then
                        TreeView1.Nodes(0).Checked = False
                        Exit For
                    End If

                Next
        End Select


        TreeView1.Enabled = True
        Exit Sub
    End Sub

    Private Sub ButtonOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonOk.Click

        ' Counts the checked entries for each of the two bancos.
        Dim count_banconote_selezionate(1) As Integer

        For i = 0 To UBound(banconote, 2)
            For j = 0 To UBound(banconote, 1)
                banconote(j, i).flagCheckedByUser = False
                If banconote(j, i).indiceBanconotaNodo >= 0 Then
                    ' Entries with no node, the disabled ones, keep False.
                    banconote(j, i).flagCheckedByUser = nodi_banconote(i)(banconote(j, i).indiceBanconotaNodo).Checked
                    If banconote(j, i).flagCheckedByUser Then
                        count_banconote_selezionate(i) += 1
                    End If
                End If

            Next


            ' A banco with no enabled entries never blocks, so zero selections pass when
            ' count_banconote(i) is 0. Otherwise the tree turns red and the form stays open, while
            ' the flags already written in this loop keep their new values.
            If count_banconote_selezionate(i) <= 0 And count_banconote(i) > 0 Then
                TreeView1.BackColor = Color.Red
                MostraMessageBox_Error(Traduci(FRASI.ERRORE_BANCONOTE_SELEZIONATE, OPZIONI_TRADUCI_FRASE.AS_IT_IS), "")
                Exit Sub
            End If
        Next

        ' Set only once the selection is accepted, so a refusal followed by closing the window
        ' still returns 2.
        codice_ritorno = CODICI_RETURN_FORM_SELEZIONA_BANCONOTE.OK 'buttonok
        Me.Close()
    End Sub

    Private Sub ButtonAnnulla_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonAnnulla.Click

        ' The cancel code is set before closing, whatever is checked, so flagCheckedByUser keeps
        ' its previous values.
        codice_ritorno = CODICI_RETURN_FORM_SELEZIONA_BANCONOTE.ANNULLA 'buttonannulla

        Me.Close()
    End Sub

    Private Sub TreeView1_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeView1.AfterSelect

    End Sub
End Class
