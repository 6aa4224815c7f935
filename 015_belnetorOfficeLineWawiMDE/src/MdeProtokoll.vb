''' <summary>
''' Collects MdeProtokollItem log entries for one job and saves them together. Initialize must run
''' first, since AddItem hands the stored Mandant to each item and Save uses it for numbering and
''' locking. Both MdeBeleg overloads of AddItem end in the third, which builds the item with the
''' current JobID and log type. Setting JobID or lProtokollTyp pushes the value to every held item,
''' and Save draws a JobID if needed, locks the job, then saves the items in order.
''' </summary>
Public Class MdeProtokoll
   Inherits System.Collections.ObjectModel.KeyedCollection(Of String, MdeProtokollItem)

   Private Shadows Const _modulname As String = "MdeProtokollItem"
   Private _man As Renlarex.OfficeLine.Engine.Mandant
   Private _mlProtokollTyp As MdeEnum.MDE_PROTOKOLL_TYPEN
   Private _JobID As Int32
   ''' <summary>
   ''' Counter behind generated keys; only the constructor sets it to zero.
   ''' </summary>
   Private lastIndex As Integer

#Region "Mandanten"
   Public Function Initialize(ByVal man As Renlarex.OfficeLine.Engine.Mandant) As Boolean
      Try
         _man = man
         Return True
      Catch ex As System.Exception
         Throw
      End Try
   End Function

   ''' <summary>
   ''' An item without a CollectionKey draws the next number, e.g. the first item
   ''' gets "#1" and the second "#2". Clear does not reset the counter, so keys keep counting.
   ''' </summary>
   Protected Overrides Function GetKeyForItem(item As MdeProtokollItem) As String
      If String.IsNullOrEmpty(item.CollectionKey) Then
         lastIndex += 1
         ' Writing the key back to the item makes later calls, for example on Remove, return the
         ' same key instead of drawing a new number.
         item.CollectionKey = "#" & lastIndex.ToString()
      End If

      Return item.CollectionKey
   End Function

   Public Function AddItem(mdeBeleg As MdeBeleg, wkz As String, betrag1 As Decimal, betrag2 As Decimal,
                               anzahl1 As Integer, anzahl2 As Integer,
                               belegjahr As Short, belegdatum As Date, belegID As Integer,
                               belegnummer As String, fehlerText As String) As MdeProtokollItem
      Try
         With mdeBeleg
            ' Empfaenger, Matchcode, Belegkennzeichen and Belegart come from the MdeBeleg here.
            Return AddItem(mdeBeleg, wkz, betrag1, betrag2, anzahl1, anzahl2, .Empfaenger, .Matchcode, belegjahr, belegdatum, _
                                belegID, belegnummer, .Belegkennzeichen, .Belegart, fehlerText)
         End With
      Catch ex As Exception
         Throw
      End Try
   End Function

   Public Function AddItem(mdeBeleg As MdeBeleg, wkz As String, betrag1 As Decimal, betrag2 As Decimal, 
                               anzahl1 As Integer, anzahl2 As Integer,
                               empfaenger As String, matchcode As String, belegjahr As Short, belegdatum As Date, 
                               belegID As Integer, belegnummer As String, belegkennzeichen As String, belegart As String, 
                               fehlerText As String) As MdeProtokollItem
      Try
         With mdeBeleg
            ' The Mde identifiers, kind and mark are taken from the MdeBeleg; the rest passes
            ' through unchanged.
            Return AddItem(.MachineID, .SessionId, .MdeBelID, .MdeBelegArt,
                           .MdeBelegKennzeichen, wkz, betrag1, betrag2, anzahl1, anzahl2, empfaenger, matchcode, belegjahr,
                           belegdatum, belegID, belegnummer, belegkennzeichen, belegart, fehlerText)
         End With
      Catch ex As Exception
         Throw
      End Try
   End Function

   Public Function AddItem(ByVal mdeMachineID As String, ByVal MdeSessionId As Integer, ByVal mdeBelegID As Long,
                           ByVal mdeBelegArt As String, ByVal mdeBelegKennzeichen As String,
                           ByVal wkz As String, ByVal betrag1 As Decimal, ByVal betrag2 As Decimal, ByVal anzahl1 As Integer, 
                           ByVal anzahl2 As Integer,
                           ByVal empfaenger As String, ByVal matchcode As String, ByVal belegjahr As Short, 
                           ByVal belegdatum As Date, ByVal belegID As Integer, ByVal belegnummer As String, 
                           ByVal belegkennzeichen As String, ByVal belegart As String, ByVal fehlerText As String) As MdeProtokollItem
      Dim item As MdeProtokollItem = Nothing
      Try
         item = New MdeProtokollItem
         item.Initialize(_man)
         item.Parent = Me
         ' JobID and log type are copied as they are now; the property setters update items that
         ' are already in the collection.
         item.JobID = _JobID
         item.lProtokollTyp = _mlProtokollTyp
         item.ID = 0
         item.FehlerText = fehlerText
         ' Left keeps at most three characters, so "EURO" becomes "EUR"; the two mark fields below
         ' are cut the same way.
         item.Wkz = Left(wkz, 3)
         item.Betrag2 = betrag2
         item.Betrag1 = betrag1
         item.Anzahl2 = anzahl2
         item.Anzahl1 = anzahl1
         item.Matchcode = matchcode
         item.Empfaenger = empfaenger
         item.Belegjahr = belegjahr
         item.Belegdatum = belegdatum
         item.Belegnummer = belegnummer
         item.BelegID = belegID
         item.Belegart = belegart
         item.Belegkennzeichen = Left(belegkennzeichen, 3)
         item.MdeBelegArt = mdeBelegArt
         item.MdeBelegKennzeichen = Left(mdeBelegKennzeichen, 3)
         item.MdeBelegID = mdeBelegID
         item.MdeSessionId = MdeSessionId
         item.MdeMachineID = mdeMachineID
         ' Add calls GetKeyForItem, which draws the next #n key when the new item has no
         ' CollectionKey.
         Me.Add(item)
         Return item
      Catch ex As Exception
         Throw
      End Try
   End Function

   Public Function Save() As Boolean
      If (JobID <= 0) Then
         ' Set through the property, so every held item gets the new JobID before it saves.
         JobID = Integration.BasicFunctions.GetBelnetorTan(_man, "abaMdeProtokoll", 1)
      End If

      Dim sema As Renlarex.Core.MultiUser.Semaphore
      Dim tableName As String = "abaMdeProtokoll"

      ' Semaphoren 
      Do
         ' Retries until the archive-mode lock on this JobID succeeds, sleeping 100 ms after each
         ' attempt, the successful one included; there is no retry limit.
         sema = _man.MultiUserServiceMain.AquireSemaphore(tableName, CStr(JobID), Renlarex.Core.MultiUser.SemaphoreLockMode.LOCK_MODE_ARCHIVE)
         Threading.Thread.Sleep(100)
      Loop While (sema.Failed)

      Dim i As Int32
      Dim bRet As Boolean = True
      Try
         For i = 0 To Count - 1
            ' Stops at the first item whose Save returns False; items saved before it stay saved,
            ' and an exception propagates with the lock released by Finally.
            bRet = bRet And Items(i).Save()
            If Not bRet Then
               Exit For
            End If
         Next
      Finally
         sema?.Dispose()
         sema = Nothing
      End Try

      Return bRet
   End Function

#End Region '              Mandanten

   ''' <summary>
   ''' Shadows, not Overrides: a call through a base-class reference runs only the base Clear and
   ''' keeps JobID and the log type.
   ''' </summary>
   Public Shadows Sub Clear()
      MyBase.Clear()
      _mlProtokollTyp = MdeEnum.MDE_PROTOKOLL_TYPEN.MDE_PROTOKOLL_TYP_MDE_BELEG
      _JobID = 0
   End Sub

   Public Sub New()
      lastIndex = 0
      _mlProtokollTyp = MdeEnum.MDE_PROTOKOLL_TYPEN.MDE_PROTOKOLL_TYP_MDE_BELEG
      _JobID = 0
   End Sub

   Public Property JobID As Int32
      Get
         Return _JobID
      End Get
      Set(ByVal nVal As Int32)
         Dim i As Int32
         ' Every held item gets the new JobID; items added later take it in AddItem.
         _JobID = nVal
         For i = 0 To Count - 1
            Items(i).JobID = _JobID
         Next
      End Set
   End Property

   Public Property lProtokollTyp As MdeEnum.MDE_PROTOKOLL_TYPEN
      Get
         Return _mlProtokollTyp
      End Get
      Set(ByVal nVal As MdeEnum.MDE_PROTOKOLL_TYPEN)
         Dim i As Int32
         ' Pushed to every held item, as with JobID.
         _mlProtokollTyp = nVal
         For i = 0 To Count - 1
            Items(i).lProtokollTyp = _mlProtokollTyp
         Next
      End Set
   End Property
End Class
