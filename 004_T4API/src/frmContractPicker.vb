''' <summary>
''' Picks a contract, a market or several markets: an exchange from the list, then a contract
''' (filtered by the search text, matched against the description or the start of the contract
''' ID), then its markets. Contracts and markets load from the server as their lists are opened.
''' Cancel returns the default passed in.
''' </summary>
Friend Class frmContractPicker

  Public Sub New()
    MyBase.New()

    'This call is required by the Windows Form Designer.
    InitializeComponent()

    ' Runs after InitializeComponent because it sets text on controls that only exist once the
    ' designer code has created them.
    initializeScreenText()

  End Sub

  ''' <summary>
  ''' Held WithEvents so that a list finishing its load from the server refreshes the matching list
  ''' box. Show sets both to Nothing once the dialog closes, which detaches those handlers.
  ''' </summary>
  Private WithEvents moContracts As ContractList
  Private WithEvents moMarkets As MarketList

#Region "Public Methods"

  ''' <summary>
  ''' Setting this changes the check box. That raises CheckedChanged, which filters the contract
  ''' list again through DisplayContracts.
  ''' </summary>
  Public Property SearchByDescription() As Boolean
    Get
      Return chkDescription.Checked
    End Get
    Set(ByVal value As Boolean)
      chkDescription.Checked = value
    End Set
  End Property

  ''' <summary>
  ''' Hides the market list, so selecting a contract here never loads its markets
  ''' (lstContract_SelectedIndexChanged returns early). A given default contract's own exchange
  ''' replaces poExchange.
  ''' </summary>
  Friend Function DisplayContract(ByVal poHost As Host, ByVal poDefault As Contract, ByVal poExchange As Exchange) As Contract
    Text = ResourceManager.GetResourceString(Me.GetType, "Contract Picker")
    lstMarket.Visible = False
    If poDefault IsNot Nothing Then poExchange = poDefault.Exchange
    Show(poHost, poExchange, poDefault)
    ' OK with no contract selected also falls back to poDefault.
    If mbOK AndAlso lstContract.SelectedItem IsNot Nothing Then Return CType(lstContract.SelectedItem, Contract)
    Return poDefault
  End Function

  ''' <summary>
  ''' Puts the default in moDefaultMarkets so DisplayMarkets preselects it once its contract's
  ''' markets arrive. ShowForMarket uses it to open its exchange and contract.
  ''' </summary>
  Friend Function DisplayMarket(ByVal poHost As Host, ByVal poDefault As Market) As Market
    Text = ResourceManager.GetResourceString(Me.GetType, "Market Picker")
    lstMarket.SelectionMode = SelectionMode.One
    moDefaultMarkets = New ArrayList
    If poDefault IsNot Nothing Then moDefaultMarkets.Add(poDefault)
    ShowForMarket(poHost, poDefault)
    If mbOK AndAlso lstMarket.SelectedItem IsNot Nothing Then Return CType(lstMarket.SelectedItem, Market)
    Return poDefault
  End Function

  ''' <summary>
  ''' poFindMarket only chooses which exchange and contract open first. Without it, the first
  ''' default market is used.
  ''' </summary>
  Friend Function DisplayMarketMulti(ByVal poHost As Host, ByVal poDefault As ArrayList, ByVal poFindMarket As Market) As ArrayList
    Text = ResourceManager.GetResourceString(Me.GetType, "Market Picker")
    lstMarket.SelectionMode = SelectionMode.MultiExtended
    ' moDefaultMarkets is never Nothing here, so DisplayMarkets can call Contains on it. The
    ' caller still gets poDefault back unchanged on cancel, even when that is Nothing.
    moDefaultMarkets = If(poDefault, New ArrayList)
    If poFindMarket Is Nothing AndAlso moDefaultMarkets.Count > 0 Then poFindMarket = CType(moDefaultMarkets(0), Market)
    ShowForMarket(poHost, poFindMarket)
    ' Copies the selected markets into a new list, which may be empty when OK is pressed with
    ' nothing selected.
    If mbOK Then Return New ArrayList(lstMarket.SelectedItems)
    Return poDefault
  End Function

#End Region

#Region "Private Methods"

  ''' <summary>
  ''' Walks from the market to its contract and then to its exchange. Any missing link leaves
  ''' Nothing, and Show then opens the first exchange.
  ''' </summary>
  Private Sub ShowForMarket(ByVal poHost As Host, ByVal poMarket As Market)
    Dim loContract As Contract = Nothing
    Dim loExchange As Exchange = Nothing
    If poMarket IsNot Nothing Then
      loContract = poMarket.Contract
      If loContract IsNot Nothing Then loExchange = loContract.Exchange
    End If
    Show(poHost, loExchange, loContract)
  End Sub

  ''' <summary>
  ''' Fills the exchanges, selects the given exchange and contract and shows the dialog.
  ''' </summary>
  Private Overloads Sub Show(ByVal poHost As Host, ByVal poExchange As Exchange, ByVal poContract As Contract)
    ' Stored before the exchanges are filled, because selecting an exchange raises
    ' SelectedIndexChanged. That runs DisplayContracts, which reads this default to select the
    ' contract.
    moDefaultContract = poContract
    cboExchange.Items.Clear()
    For Each loExchange As Exchange In poHost.MarketData.Exchanges.GetSortedList
      cboExchange.Items.Add(loExchange)
    Next
    ' An exchange not in the list falls back to the first one. With no exchanges at all, nothing
    ' is selected and the contract list stays empty.
    If poExchange IsNot Nothing AndAlso cboExchange.Items.Contains(poExchange) Then
      cboExchange.SelectedItem = poExchange
    ElseIf cboExchange.Items.Count > 0 Then
      cboExchange.SelectedIndex = 0
    End If
    ' Reset before ShowDialog, which blocks until OK or Cancel hides the form, so an earlier OK
    ' cannot carry over.
    mbOK = False
    TopMost = True
    ShowDialog()
    moContracts = Nothing
    moMarkets = Nothing
  End Sub

  Private Sub cboExchange_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboExchange.SelectedIndexChanged
    Dim loExchange As Exchange = CType(cboExchange.SelectedItem, Exchange)
    If loExchange Is Nothing Then Return
    ' Reading Contracts asks the server for them when they have not been loaded yet.
    moContracts = loExchange.Contracts
    DisplayContracts()
  End Sub

  Private Sub txtSearch_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSearch.TextChanged, chkDescription.CheckedChanged
    DisplayContracts()
  End Sub

  Private Sub DisplayContracts()
    ' Keeps the current selection across a refilter. When nothing is selected yet, the default
    ' contract takes its place.
    Dim loSelected As Object = If(lstContract.SelectedItem, moDefaultContract)
    lstContract.Items.Clear()
    If moContracts Is Nothing Then Return
    Dim lsSearch As String = txtSearch.Text.Trim
    For Each loContract As Contract In moContracts.GetSortedList
      ' For example, the search "cl" without description search keeps ID "CL" and "CLX" but not
      ' "MCL". With description search, any contract whose description contains "cl" in any case
      ' is kept.
      If lsSearch = "" OrElse _
         (SearchByDescription AndAlso loContract.Description.IndexOf(lsSearch, StringComparison.OrdinalIgnoreCase) >= 0) OrElse _
         (Not SearchByDescription AndAlso loContract.ContractID.StartsWith(lsSearch, StringComparison.OrdinalIgnoreCase)) Then
        lstContract.Items.Add(loContract)
      End If
    Next
    ' Selecting the item raises lstContract_SelectedIndexChanged, which loads that contract's
    ' markets when the market list is shown.
    If loSelected IsNot Nothing AndAlso lstContract.Items.Contains(loSelected) Then lstContract.SelectedItem = loSelected
  End Sub

  Private Sub lstContract_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstContract.SelectedIndexChanged
    If Not lstMarket.Visible Then Return
    Dim loContract As Contract = CType(lstContract.SelectedItem, Contract)
    If loContract Is Nothing Then Return
    ' Reading Markets asks the server for them when they have not been loaded yet.
    moMarkets = loContract.Markets
    DisplayMarkets()
  End Sub

  Private Sub DisplayMarkets()
    ' Copied before Clear empties SelectedItems. The same markets and any defaults are then
    ' selected again after the refill.
    Dim loSelected As New ArrayList(lstMarket.SelectedItems)
    lstMarket.Items.Clear()
    If moMarkets Is Nothing Then Return
    For Each loMarket As Market In moMarkets.GetSortedList
      lstMarket.Items.Add(loMarket)
      ' In single selection mode each SetSelected replaces the previous one, so the last matching
      ' market in sorted order stays selected.
      If loSelected.Contains(loMarket) OrElse (moDefaultMarkets IsNot Nothing AndAlso moDefaultMarkets.Contains(loMarket)) Then lstMarket.SetSelected(lstMarket.Items.Count - 1, True)
    Next
  End Sub

  ''' <summary>
  ''' Lists complete on the API's thread, so they are shown again on the window's thread.
  ''' </summary>
  Private Sub moContracts_ContractListComplete(ByVal poContractList As ContractList) Handles moContracts.ContractListComplete
    ' Without a window handle, BeginInvoke cannot post the refresh, so it is skipped.
    If Me.IsHandleCreated Then Me.BeginInvoke(New MethodInvoker(AddressOf DisplayContracts))
  End Sub

  Private Sub moMarkets_MarketListComplete(ByVal poMarketList As MarketList) Handles moMarkets.MarketListComplete
    If Me.IsHandleCreated Then Me.BeginInvoke(New MethodInvoker(AddressOf DisplayMarkets))
  End Sub

  ''' <summary>
  ''' A double-click on either list accepts the dialog just like OK.
  ''' </summary>
  Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click, lstContract.DoubleClick, lstMarket.DoubleClick
    mbOK = True
    Me.Hide()
  End Sub

  Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
    mbOK = False
    Me.Hide()
  End Sub

  Protected Sub initializeScreenText()
    lblExchange.Text = ResourceManager.GetResourceString(Me.GetType, "Exchange", ResourceStringFormatType.Colon)
    lblSearch.Text = ResourceManager.GetResourceString(Me.GetType, "Search", ResourceStringFormatType.Colon)
    chkDescription.Text = ResourceManager.GetResourceString(Me.GetType, "Search by description")
    cmdOK.Text = ResourceManager.GetResourceString(Me.GetType, "OK")
    cmdCancel.Text = ResourceManager.GetResourceString(Me.GetType, "Cancel")
  End Sub

#End Region

#Region "Private Member Variables"

  Private mbOK As Boolean
  Private moDefaultContract As Contract
  Private moDefaultMarkets As ArrayList

#End Region

End Class
