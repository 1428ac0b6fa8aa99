''' <summary>
''' Keeps the party's equipment inventory as two keyed collections: item entries, each with an entry
''' id, a catalog item id and an owner id, and affixes, each tied to one entry by its ItemSerial. A
''' counter is kept alongside them. Displayed and compared stats are never stored; each is rebuilt
''' by taking the catalog record from GameData.Index, summing the entry's affixes for one stat in
''' SumAffixLevel, and scaling the base value with ComputeStatValue. Equipping only writes an owner
''' id, where 0 means unowned, and enhancing turns a material entry into a new affix on another
''' entry. SerializeState and LoadState round-trip the counter, the entries and the affixes as one
''' slash-separated string, and the Build*Rows methods turn the same data into ArrayLists of Row for
''' display.
''' </summary>
Public Class EquipmentManager
    ''' <summary>
    ''' Highest entry id FindFreeEntryId will hand out, which also caps how many entries can get
    ''' distinct ids.
    ''' </summary>
    Private Const MaxEntries As Integer = 255
    ''' <summary>
    ''' Entries are keyed "ID" plus EntryId. AddItemEntry, LoadState, RemoveEntry,
    ''' RemoveEntryByItem, TryEnhanceItem, AffixName and BuildAffixRows all build the key the same
    ''' way, so changing the key format means changing all of them together.
    ''' </summary>
    Private items As Collection = New Collection
    ''' <summary>
    ''' Affixes are keyed "ID" plus their own Id. Each affix's ItemSerial holds the EntryId it
    ''' belongs to. Removing an entry through RemoveEntry or RemoveEntryByItem leaves its affixes in
    ''' place; only TakeEntry also calls RemoveAffixesOf.
    ''' </summary>
    Private affixes As Collection = New Collection
    ''' <summary>
    ''' Saved as the first slash-separated field by SerializeState and set back to 0 by ClearAll.
    ''' </summary>
    Private secretBookCounter As Counter = New Counter("王国見聞録", 0, "")

    Enum EquipCategory
        Sword = 1
        Spear = 2
        Axe = 3
        Bow = 4
        Staff = 5
        Dagger = 6
        Shield = 7
        Helmet = 8
        Armor = 9
    End Enum

    ''' <summary>
    ''' Only the stored numbers matter. For weapons, kinds 1 to 9 carry these names in AffixName and
    ''' SumAffixLevel. Armor, helmets and shields reuse the same numbers with other meanings, and
    ''' EntryHasResistance uses members 7 to 10 only for their numeric values.
    ''' </summary>
    Enum AffixKind
        Sharp = 1
        Heavy = 2
        Beautiful = 3
        Light = 4
        Dull = 5
        Dirty = 6
        HighQuality = 7
        LowQuality = 8
        Stable = 9
        Sturdy = 10
    End Enum

    Enum MaterialKind
        Ore = 1
        Herb = 2
        Gem = 3
        Hide = 4
        Wood = 5
        Cloth = 6
    End Enum

    ''' <summary>
    ''' Chooses the branch taken in SumAffixLevel and both ComputeStatValue overloads. Critical gets
    ''' a nonzero level only for weapon categories 1 to 8.
    ''' </summary>
    Enum StatKind
        Attack = 1
        Accuracy = 2
        Weight = 3
        FreeSlots = 4
        Price = 5
        Critical = 6
    End Enum

    Enum RarityTier
        Common = 1
        Uncommon = 2
        Rare = 3
        Epic = 4
        Legendary = 5
        Mythic = 6
    End Enum

    ''' <summary>
    ''' Empties both collections and zeroes the counter. LoadState calls it first so reloaded keys
    ''' cannot collide with keys already present.
    ''' </summary>
    Public Sub ClearAll()
        items.Clear()
        affixes.Clear()
        Call secretBookCounter.SetValue(0)
    End Sub

    ''' <summary>
    ''' Expects the string produced by SerializeState: the counter, then colon-separated entry
    ''' texts, then colon-separated affix texts, joined by "/". Each text is handed to the ItemEntry
    ''' or CounterTrio constructor for parsing.
    ''' </summary>
    Public Sub LoadState(ByVal data As String)
        Dim parts, fields As String()
        Dim entry As ItemEntry
        Dim affix As CounterTrio
        Dim i, j As Integer

        parts = data.Split("/")
        Call ClearAll()

        ' CInt raises an exception if the first field is not numeric. By then ClearAll has already
        ' emptied the inventory.
        Call secretBookCounter.SetValue(CInt(parts(0)))

        If parts.Length >= 1 Then
            fields = parts(1).Split(":")

            For i = 0 To fields.Length - 1
                ' Empty fields are skipped, so an empty section or a stray colon adds nothing.
                If fields(i) <> "" Then
                    entry = New ItemEntry("", fields(i))
                    ' Collection.Add raises an exception on a duplicate key. Saved data with a
                    ' repeated entry id stops the load at that point and keeps the entries read
                    ' before it.
                    Call items.Add(entry, "ID" + entry.EntryId.ToString)
                End If
            Next
        End If

        If parts.Length >= 2 Then
            fields = parts(2).Split(":")

            For j = 0 To fields.Length - 1
                If fields(j) <> "" Then
                    affix = New CounterTrio("", fields(j))
                    ' Keyed by the affix's own Id, matching AddAffix, so RemoveAffixesOf can
                    ' remove it by key later.
                    Call affixes.Add(affix, "ID" + affix.Id.ToString)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds the counterpart of LoadState. For example, counter 3, two entries and one affix
    ''' become "3/e1:e2/a1", where each e and a is that object's own text form.
    ''' </summary>
    Public Function SerializeState() As String
        Dim parts(2) As String
        Dim result As String
        Dim entry As ItemEntry
        Dim affix As CounterTrio

        parts(0) = secretBookCounter.GetValue

        For Each entry In items
            parts(1) = parts(1) + entry.Serialize() + ":"
        Next
        ' The loop leaves a trailing colon after the last item, and TrimLastChar drops it so
        ' LoadState does not see an extra field.
        parts(1) = Calc.TrimLastChar(parts(1))

        For Each affix In affixes
            parts(2) = parts(2) + affix.ToText() + ":"
        Next
        parts(2) = Calc.TrimLastChar(parts(2))

        result = String.Join("/", parts)

        Return result
    End Function

    Public Sub Reset()
        Call ClearAll()
    End Sub

    ''' <summary>
    ''' Returns the id of a random catalog record in category 15 whose Rank is at most level. It
    ''' returns 0 when none qualifies, so callers must treat 0 as no result.
    ''' </summary>
    Public Function PickTreasureId(ByVal level As Integer) As Integer
        Dim candidateRow As Row
        Dim candidates As Collection
        Dim result As Integer = 0

        candidates = New Collection
        For Each item As ShipRecord In GameData.Index.GetItems()
            With item
                ' Unlike PickMatchingId, there is no lower bound on Rank here, so every treasure
                ' from rank 1 up to level is a candidate.
                If .Category = 15 Then
                    If .Rank <= level Then
                        candidateRow = New Row(0)
                        candidateRow.SetCell(0, .Id)
                        candidates.Add(candidateRow)
                    End If
                End If
            End With
        Next
        If candidates.Count > 0 Then
            ' The target is a zero-based position. The loop below counts positions from 0 while
            ' walking the collection and stops at the target, instead of indexing the one-based
            ' Collection directly.
            Dim target As Integer = Calc.RandomBetween(0, candidates.Count - 1)
            Dim index As Integer = 0

            For Each candidate As Row In candidates
                If index = target Then
                    result = CInt(candidate.Cell(0))
                    Exit For
                End If
                index += 1
            Next
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns a random catalog id whose category group matches the requested slot and whose Rank
    ''' lies within two below level. It returns 0 when nothing matches.
    ''' </summary>
    Public Function PickMatchingId(ByVal level As Integer, ByVal category As TimeSlot.SlotCategory) As Integer
        Dim candidateRow As Row
        Dim result As Integer = 0
        Dim candidates As Collection
        Dim matched As Boolean

        candidates = New Collection
        For Each item As ShipRecord In GameData.Index.GetItems()
            With item
                matched = False
                ' Category groups: 1 to 8 are weapons, 9 to 11 armor, 12 shields, 13 and 14
                ' helmets, 15 treasure and 16 materials. Any other category never matches.
                Select Case .Category
                    Case 1, 2, 3, 4, 5, 6, 7, 8
                        ' The rank window is inclusive. For level 5, ranks 3, 4 and 5 qualify; for
                        ' level 1 only rank 1 and below can match.
                        If category = TimeSlot.SlotCategory.Weapon AndAlso .Rank <= level AndAlso .Rank >= level - 2 Then
                            matched = True
                        End If
                    Case 9, 10, 11
                        If category = TimeSlot.SlotCategory.Armor AndAlso .Rank <= level AndAlso .Rank >= level - 2 Then
                            matched = True
                        End If
                    Case 12
                        If category = TimeSlot.SlotCategory.Shield AndAlso .Rank <= level AndAlso .Rank >= level - 2 Then
                            matched = True
                        End If
                    Case 13, 14
                        If category = TimeSlot.SlotCategory.Helmet AndAlso .Rank <= level AndAlso .Rank >= level - 2 Then
                            matched = True
                        End If
                    Case 15
                        If category = TimeSlot.SlotCategory.Treasure AndAlso .Rank <= level AndAlso .Rank >= level - 2 Then
                            matched = True
                        End If
                    Case 16
                        If category = TimeSlot.SlotCategory.Material AndAlso .Rank <= level AndAlso .Rank >= level - 2 Then
                            matched = True
                        End If
                End Select
                If matched Then
                    candidateRow = New Row(0)
                    candidateRow.SetCell(0, .Id)
                    candidates.Add(candidateRow)
                End If
            End With
        Next
        If candidates.Count > 0 Then
            Dim target As Integer = Calc.RandomBetween(0, candidates.Count - 1)
            Dim index As Integer = 0

            For Each candidate As Row In candidates
                If index = target Then
                    result = CInt(candidate.Cell(0))
                    Exit For
                End If
                index += 1
            Next
        End If
        Return result
    End Function

    ''' <summary>
    ''' Builds one Row per inventory entry, except that category 16 entries sharing an item id
    ''' collapse into one row whose cell 7 counts them.
    ''' </summary>
    Public Function BuildItemRows() As ArrayList
        Dim rows As New ArrayList
        Dim newRow As Row
        For Each entry As ItemEntry In items
            With entry
                Dim isNew As Boolean
                Dim item As ShipRecord = GameData.Index.GetItem(.ItemId)

                isNew = True
                If item.Category = 16 Then
                    ' The row list is scanned on each material entry, so merged rows show the
                    ' stats and entry id of the first entry of that item.
                    For Each existing As Row In rows
                        If CInt(existing.Cell(10)) = .ItemId Then
                            existing.SetCell(7, CInt(existing.Cell(7)) + 1)
                            isNew = False
                            Exit For
                        End If
                    Next
                End If
                If isNew = True Then
                    ' Row(10) is filled in cells 0 through 10: name, category label, attack,
                    ' accuracy, weight, free slots, price, material count or "", owner name or "",
                    ' entry id and item id.
                    newRow = New Row(10)
                    newRow.SetCell(0, item.Name)
                    newRow.SetCell(1, GetCategoryName(item.Category))
                    newRow.SetCell(2, ComputeStatValue(item, .EntryId, StatKind.Attack))
                    newRow.SetCell(3, ComputeStatValue(item, .EntryId, StatKind.Accuracy))
                    newRow.SetCell(4, ComputeStatValue(item, .EntryId, StatKind.Weight))
                    newRow.SetCell(5, ComputeStatValue(item, .EntryId, StatKind.FreeSlots))
                    newRow.SetCell(6, ComputeStatValue(item, .EntryId, StatKind.Price))
                    If item.Category = 16 Then
                        newRow.SetCell(7, 1)
                    Else
                        newRow.SetCell(7, "")
                    End If
                    ' Owner ids above 0 are resolved to a crew name through GameData.Progress; 0
                    ' or less means the entry is unequipped.
                    If .OwnerId > 0 Then
                        newRow.SetCell(8, GameData.Progress.GetCrewName(.OwnerId))
                    Else
                        newRow.SetCell(8, "")
                    End If
                    newRow.SetCell(9, .EntryId)
                    newRow.SetCell(10, .ItemId)
                    rows.Add(newRow)
                End If
            End With
        Next

        Return rows
    End Function

    ''' <summary>
    ''' Sums the affix-adjusted weight of every entry whose OwnerId equals ownerId. Passing 0 sums
    ''' all unequipped entries.
    ''' </summary>
    Public Function SumEquippedWeight(ByVal ownerId As Integer) As Integer
        Dim total As Integer = 0
        Dim item As ShipRecord

        For Each entry As ItemEntry In items
            With entry
                If .OwnerId = ownerId Then
                    item = GameData.Index.GetItem(.ItemId)
                    total += ComputeStatValue(item, .EntryId, StatKind.Weight)
                End If
            End With
        Next

        Return total
    End Function

    ''' <summary>
    ''' Clears the owner of the first entry held by ownerId whose category maps to kind. Categories
    ''' 1 to 8 map to Weapon, 9 to 11 to Armor, 12 to Shield, and 13 and 14 to Helmet.
    ''' </summary>
    Public Sub UnequipCategory(ByVal ownerId As Integer, ByVal kind As PartyRoster.ResourceKind)
        Dim item As ShipRecord
        Dim itemKind As PartyRoster.ResourceKind

        For Each entry As ItemEntry In items
            With entry
                If .OwnerId = ownerId Then
                    item = GameData.Index.GetItem(.ItemId)
                    Select Case item.Category
                        Case 1, 2, 3, 4, 5, 6, 7, 8
                            itemKind = PartyRoster.ResourceKind.Weapon
                        Case 9, 10, 11
                            itemKind = PartyRoster.ResourceKind.Armor
                        Case 12
                            itemKind = PartyRoster.ResourceKind.Shield
                        Case 13, 14
                            itemKind = PartyRoster.ResourceKind.Helmet
                    End Select
                    ' Exit For limits the change to one entry even if the owner somehow holds two
                    ' in the same slot.
                    If itemKind = kind Then
                        .OwnerId = 0
                        Exit For
                    End If
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Same slot mapping and search order as UnequipCategory, but it returns the catalog item id of
    ''' the first match, or 0 if the owner has nothing in that slot.
    ''' </summary>
    Public Function FindEquippedItemId(ByVal ownerId As Integer, ByVal kind As PartyRoster.ResourceKind) As Integer
        Dim result As Integer = 0
        Dim item As ShipRecord
        Dim itemKind As PartyRoster.ResourceKind

        For Each entry As ItemEntry In items
            With entry
                If .OwnerId = ownerId Then
                    item = GameData.Index.GetItem(.ItemId)
                    Select Case item.Category
                        Case 1, 2, 3, 4, 5, 6, 7, 8
                            itemKind = PartyRoster.ResourceKind.Weapon
                        Case 9, 10, 11
                            itemKind = PartyRoster.ResourceKind.Armor
                        Case 12
                            itemKind = PartyRoster.ResourceKind.Shield
                        Case 13, 14
                            itemKind = PartyRoster.ResourceKind.Helmet
                    End Select
                    If itemKind = kind Then
                        result = .ItemId
                        Exit For
                    End If
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' For an armor entry in categories 9 to 11, returns a leading space followed by the
    ''' comma-joined names of its resistances. Every other category, an armor entry without
    ''' resistances, and an unknown entry id all return "".
    ''' </summary>
    Public Function DescribeResistances(ByVal entryId As Integer) As String
        Dim result As String = ""
        Dim item As ShipRecord
        For Each entry As ItemEntry In items
            With entry
                If .EntryId = entryId Then
                    item = GameData.Index.GetItem(.ItemId)
                    Select Case item.Category
                        Case 1, 2, 3, 4, 5, 6, 7, 8
                            result = ""
                        Case 9, 10, 11
                            Dim names() As String = {"耐火", "耐水", "耐風", "耐土"}
                            Dim found As String = ""
                            Dim index As Integer
                            ' Resistance numbers 1 to 4 index the names array at index - 1. An
                            ' entry with resistances 1 and 3 yields the first and third names
                            ' joined as "a,c" with a space in front.
                            For index = 1 To 4
                                If EntryHasResistance(entryId, index) = True Then
                                    If found = "" Then
                                        found = names(index - 1)
                                    Else
                                        found += "," + names(index - 1)
                                    End If
                                End If
                            Next
                            If found <> "" Then
                                result = " " + found
                            Else
                                Exit Select
                            End If
                        Case 12
                            result = ""
                        Case 13, 14
                            result = ""
                    End Select
                    ' Entry ids are unique, so the search stops after the matching entry.
                    Exit For
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Same search as FindEquippedItemId but returns the EntryId. CanEquipWithinBudget and
    ''' BuildUpgradeRows use it to find the entry that a new item would replace.
    ''' </summary>
    Public Function FindEquippedEntryId(ByVal ownerId As Integer, ByVal kind As PartyRoster.ResourceKind) As Integer
        Dim result As Integer = 0
        Dim item As ShipRecord
        Dim itemKind As PartyRoster.ResourceKind
        For Each entry As ItemEntry In items
            With entry
                If .OwnerId = ownerId Then
                    item = GameData.Index.GetItem(.ItemId)
                    Select Case item.Category
                        Case 1, 2, 3, 4, 5, 6, 7, 8
                            itemKind = PartyRoster.ResourceKind.Weapon
                        Case 9, 10, 11
                            itemKind = PartyRoster.ResourceKind.Armor
                        Case 12
                            itemKind = PartyRoster.ResourceKind.Shield
                        Case 13, 14
                            itemKind = PartyRoster.ResourceKind.Helmet
                    End Select
                    If itemKind = kind Then
                        result = .EntryId
                        Exit For
                    End If
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns 0 when no entry has this id.
    ''' </summary>
    Public Function GetItemIdOfEntry(ByVal entryId As Integer) As Integer
        Dim result As Integer = 0
        For Each entry As ItemEntry In items
            With entry
                If entry.EntryId = entryId Then
                    result = .ItemId
                    Exit For
                End If
            End With

        Next
        Return result
    End Function

    ''' <summary>
    ''' Looks up the entry, then computes one affix-adjusted stat through the entry-aware
    ''' ComputeStatValue overload. It returns 0 for an unknown entry id.
    ''' </summary>
    Public Function GetStatValueOfEntry(ByVal entryId As Integer, ByVal stat As StatKind) As Integer
        Dim result As Integer = 0
        Dim item As ShipRecord
        For Each entry As ItemEntry In items
            With entry
                If entry.EntryId = entryId Then
                    item = GameData.Index.GetItem(.ItemId)
                    result = ComputeStatValue(item, .EntryId, stat)

                    Exit For
                End If
            End With

        Next
        Return result
    End Function

    ''' <summary>
    ''' Fills the name, attack, weight and accuracy of one entry through ByRef parameters. When the
    ''' id is not found, all four are left as they were, which is why callers set defaults before
    ''' calling.
    ''' </summary>
    Public Sub ReadEntryStats(ByVal entryId As Integer, ByRef name As String, ByRef attack As Integer, ByRef weight As Integer, ByRef accuracy As Integer)
        Dim entry As ItemEntry
        Dim item As ShipRecord
        For Each entry In items
            With entry
                If .EntryId = entryId Then
                    item = GameData.Index.GetItem(.ItemId)
                    name = item.Name
                    attack = ComputeStatValue(item, .EntryId, StatKind.Attack)
                    weight = ComputeStatValue(item, .EntryId, StatKind.Weight)
                    accuracy = ComputeStatValue(item, .EntryId, StatKind.Accuracy)
                    Exit For
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Checks whether ownerId's armor in categories 9 to 11 carries resistance 1 to 4, using the
    ''' same affix mapping as EntryHasResistance.
    ''' </summary>
    Public Function OwnerHasResistance(ByVal ownerId As Integer, ByVal resistance As Integer) As Boolean
        Dim result As Boolean = False
        Dim item As ShipRecord
        For Each entry As ItemEntry In items
            With entry
                If .OwnerId = ownerId Then
                    item = GameData.Index.GetItem(.ItemId)
                    Select Case item.Category
                        Case 9, 10, 11
                            For Each affix As CounterTrio In affixes
                                If affix.ItemSerial = .EntryId Then
                                    ' Kinds 7, 8, 9 and 10 stand for resistances 1, 2, 3 and 4.
                                    ' The AffixKind members are used here only for those numbers.
                                    Select Case affix.Kind
                                        Case AffixKind.Sturdy
                                            If resistance = 4 Then
                                                result = True
                                            End If
                                        Case AffixKind.HighQuality
                                            If resistance = 1 Then
                                                result = True
                                            End If
                                        Case AffixKind.LowQuality
                                            If resistance = 2 Then
                                                result = True
                                            End If
                                        Case AffixKind.Stable
                                            If resistance = 3 Then
                                                result = True
                                            End If
                                    End Select
                                End If
                            Next
                            ' This Exit For leaves the loop over entries, so only the first armor
                            ' entry found for the owner is consulted.
                            Exit For
                    End Select
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Same affix-to-resistance mapping as OwnerHasResistance, applied to one entry id. It returns
    ''' False for non-armor categories and for unknown ids.
    ''' </summary>
    Public Function EntryHasResistance(ByVal entryId As Integer, ByVal resistance As Integer) As Boolean
        Dim result As Boolean = False
        Dim item As ShipRecord
        For Each entry As ItemEntry In items
            With entry
                If .EntryId = entryId Then
                    item = GameData.Index.GetItem(.ItemId)
                    Select Case item.Category
                        Case 9, 10, 11
                            For Each affix As CounterTrio In affixes
                                If affix.ItemSerial = .EntryId Then
                                    Select Case affix.Kind
                                        Case AffixKind.Sturdy
                                            If resistance = 4 Then
                                                result = True
                                            End If
                                        Case AffixKind.HighQuality
                                            If resistance = 1 Then
                                                result = True
                                            End If
                                        Case AffixKind.LowQuality
                                            If resistance = 2 Then
                                                result = True
                                            End If
                                        Case AffixKind.Stable
                                            If resistance = 3 Then
                                                result = True
                                            End If
                                    End Select
                                End If
                            Next
                            Exit For
                    End Select
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns True when the owner's Strength stat covers the weight of all equipped entries, with
    ''' the one in the given slot swapped for entryId. It returns False if entryId is not in the
    ''' inventory.
    ''' </summary>
    Public Function CanEquipWithinBudget(ByVal ownerId As Integer, ByVal kind As PartyRoster.ResourceKind, ByVal entryId As Integer) As Boolean
        Dim result As Boolean = False
        Dim budget As Integer = GameData.Progress.GetStatValue(ownerId, StatBlock.SlotKey.Strength)
        Dim currentId As Integer = FindEquippedEntryId(ownerId, kind)
        Dim currentAttack As Integer = 0
        Dim currentWeight As Integer = 0
        Dim currentAccuracy As Integer = 0
        Dim currentName As String = ""

        If currentId > 0 Then
            Call ReadEntryStats(currentId, currentName, currentAttack, currentWeight, currentAccuracy)
        End If

        '装備している武器や防具は消費ポイントに含める
        Dim total As Integer = 0
        ' The entry currently in the slot is left out because the candidate would replace it. With
        ' no current entry, currentId is 0, which no entry id from FindFreeEntryId equals, so
        ' every equipped entry counts.
        For Each other As ItemEntry In items
            With other
                If .OwnerId = ownerId Then
                    If .EntryId <> currentId Then
                        Dim otherItem As ShipRecord = GameData.Index.GetItem(.ItemId)
                        total = total + ComputeStatValue(otherItem, .EntryId, StatKind.Weight)
                    End If
                End If
            End With
        Next

        For Each candidate As ItemEntry In items
            With candidate
                If .EntryId = entryId Then
                    Dim candidateItem As ShipRecord = GameData.Index.GetItem(.ItemId)
                    '残りの魔力が足りているかどうかを見る
                    If budget >= total + ComputeStatValue(candidateItem, .EntryId, StatKind.Weight) Then
                        result = True
                    End If
                    Exit For
                End If
            End With
        Next

        Return result
    End Function

    ''' <summary>
    ''' Lists unowned entries that the owner may equip in the given slot and that fit the Strength
    ''' budget, each showing its stats beside the difference from what the owner holds now.
    ''' </summary>
    Public Function BuildUpgradeRows(ByVal ownerId As Integer, ByVal kind As PartyRoster.ResourceKind) As ArrayList
        Dim newRow As Row
        Dim currentAccuracy As Integer
        Dim currentId As Integer
        Dim currentName As String
        Dim currentAttack As Integer
        Dim currentWeight As Integer
        Dim rows As New ArrayList
        ' Only entries whose category equals this value appear, so one slot shows a single
        ' category for a given owner.
        Dim wantedType As Integer = GameData.Progress.GetEquipableCategory(ownerId, kind)

        currentId = FindEquippedEntryId(ownerId, kind)

        'デフォルト能力値
        currentAttack = 0
        currentWeight = 0
        currentAccuracy = 0
        currentName = ""
        ' With the slot empty, the current stats stay 0, so every difference equals the
        ' candidate's own value.
        If currentId > 0 Then
            Call ReadEntryStats(currentId, currentName, currentAttack, currentWeight, currentAccuracy)
        End If

        For Each entry As ItemEntry In items
            With entry
                If .OwnerId = 0 Then
                    Dim item As ShipRecord = GameData.Index.GetItem(.ItemId)
                    Dim attack As Integer = ComputeStatValue(item, .EntryId, StatKind.Attack)
                    Dim weight As Integer = ComputeStatValue(item, .EntryId, StatKind.Weight)
                    Dim accuracy As Integer = 0
                    Dim critical As Integer = 0
                    Dim freeSlots As Integer = ComputeStatValue(item, .EntryId, StatKind.FreeSlots)
                    Dim price As Integer = ComputeStatValue(item, .EntryId, StatKind.Price)

                    If item.Category = wantedType Then
                        ' Each candidate rescans the whole inventory inside CanEquipWithinBudget,
                        ' so the cost grows with the square of the entry count.
                        If CanEquipWithinBudget(ownerId, kind, .EntryId) = True Then
                            ' Weapon rows use cells 0 to 8, armor rows 0 to 10, and shield and
                            ' helmet rows 0 to 6. The entry id always goes in the last cell.
                            Select Case kind
                                Case PartyRoster.ResourceKind.Weapon
                                    newRow = New Row(8)
                                Case PartyRoster.ResourceKind.Armor
                                    newRow = New Row(10)
                                Case Else
                                    newRow = New Row(6)
                            End Select
                            newRow.SetCell(0, 0)
                            newRow.SetCell(1, item.Name)
                            ' Subtraction binds tighter than the ampersand, so the difference is
                            ' computed first. Attack 45 against 40 shows "45(+5)", 35 shows
                            ' "35(-5)" because the negative number carries its own sign, and 40
                            ' shows "40(0)".
                            If attack > currentAttack Then
                                newRow.SetColor(2, "")
                                newRow.SetCell(2, attack & "(+" & attack - currentAttack & ")")
                            ElseIf attack < currentAttack Then
                                newRow.SetColor(2, "")
                                newRow.SetCell(2, attack & "(" & attack - currentAttack & ")")
                            Else
                                newRow.SetCell(2, attack & "(" & attack - currentAttack & ")")
                            End If
                            Select Case kind
                                Case PartyRoster.ResourceKind.Weapon
                                    accuracy = ComputeStatValue(item, .EntryId, StatKind.Accuracy)
                                    If accuracy > currentAccuracy Then
                                        newRow.SetCell(3, accuracy & "(+" & accuracy - currentAccuracy & ")")
                                        newRow.SetColor(3, "")
                                    ElseIf accuracy < currentAccuracy Then
                                        newRow.SetCell(3, accuracy & "(" & accuracy - currentAccuracy & ")")
                                        newRow.SetColor(3, "")
                                    Else
                                        newRow.SetCell(3, accuracy & "(" & accuracy - currentAccuracy & ")")
                                    End If
                                    ' The displayed value is critical * 3 + 2, so levels 0, 1 and
                                    ' 2 show 2, 5 and 8. The separate 0 branch gives the same 2.
                                    critical = ComputeStatValue(item, .EntryId, StatKind.Critical)
                                    If critical = 0 Then
                                        newRow.SetCell(4, 2)
                                    Else
                                        newRow.SetCell(4, critical * 3 + 2)
                                    End If
                                    ' There is no equal branch here, so the same weight falls to
                                    ' the Else branch and shows "(0)".
                                    If weight > currentWeight Then
                                        newRow.SetCell(5, weight & "(+" & weight - currentWeight & ")")
                                        newRow.SetColor(5, "")
                                    Else
                                        newRow.SetCell(5, weight & "(" & weight - currentWeight & ")")
                                        newRow.SetColor(5, "")
                                    End If
                                    newRow.SetCell(6, freeSlots)
                                    newRow.SetCell(7, price)
                                    newRow.SetCell(8, .EntryId)
                                Case PartyRoster.ResourceKind.Armor
                                    ' Columns 3 to 6 mark resistances 1 to 4 with ○ or ×, in the
                                    ' same order as the names in DescribeResistances.
                                    If EntryHasResistance(.EntryId, 1) = True Then
                                        newRow.SetCell(3, "○")
                                    Else
                                        newRow.SetCell(3, "×")
                                    End If
                                    If EntryHasResistance(.EntryId, 2) = True Then
                                        newRow.SetCell(4, "○")
                                    Else
                                        newRow.SetCell(4, "×")
                                    End If
                                    If EntryHasResistance(.EntryId, 3) = True Then
                                        newRow.SetCell(5, "○")
                                    Else
                                        newRow.SetCell(5, "×")
                                    End If
                                    If EntryHasResistance(.EntryId, 4) = True Then
                                        newRow.SetCell(6, "○")
                                    Else
                                        newRow.SetCell(6, "×")
                                    End If
                                    If weight > currentWeight Then
                                        newRow.SetCell(7, weight & "(+" & weight - currentWeight & ")")
                                        newRow.SetColor(7, "")
                                    Else
                                        newRow.SetCell(7, weight & "(" & weight - currentWeight & ")")
                                        newRow.SetColor(7, "")
                                    End If
                                    newRow.SetCell(8, freeSlots)
                                    newRow.SetCell(9, price)
                                    newRow.SetCell(10, .EntryId)
                                Case Else
                                    If weight > currentWeight Then
                                        newRow.SetCell(3, weight & "(+" & weight - currentWeight & ")")
                                        newRow.SetColor(3, "")
                                    Else
                                        newRow.SetCell(3, weight & "(" & weight - currentWeight & ")")
                                        newRow.SetColor(3, "")
                                    End If
                                    newRow.SetCell(4, freeSlots)
                                    newRow.SetCell(5, price)
                                    newRow.SetCell(6, .EntryId)
                            End Select
                            rows.Add(newRow)
                        End If
                    End If
                End If
            End With
        Next
        Return rows
    End Function

    ''' <summary>
    ''' Sets the owner of the matching entry without checking the slot, the job or the Strength
    ''' budget. Callers run CanEquipWithinBudget and UnequipCategory themselves if they need those
    ''' checks.
    ''' </summary>
    Public Sub AssignEquipOwner(ByVal ownerId As Integer, ByVal entryId As Integer)
        For Each entry As ItemEntry In items
            With entry
                If .EntryId = entryId Then
                    .OwnerId = ownerId
                    Exit For
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Returns every entry of this owner to the unowned pool by setting OwnerId to 0.
    ''' </summary>
    Public Sub ClearOwner(ByVal ownerId As Integer)
        For Each entry As ItemEntry In items
            With entry
                If .OwnerId = ownerId Then
                    .OwnerId = 0
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Returns the first entry holding itemId, or 0. This is the same entry RemoveEntryByItem later
    ''' removes.
    ''' </summary>
    Private Function FindEntryIdByItem(ByVal itemId As Integer) As Integer
        Dim result As Integer = 0
        For Each entry As ItemEntry In items
            With entry
                If .ItemId = itemId Then
                    result = .EntryId
                    Exit For
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Consumes one entry of materialId to add one affix to entryId and returns the new affix's
    ''' display name. Any failure, such as a missing entry key, is swallowed and yields "".
    ''' </summary>
    Public Function TryEnhanceItem(ByVal entryId As Integer, ByVal materialId As Integer) As String
        Dim result As String = ""
        Try
            Dim entry As ItemEntry = items("ID" + entryId.ToString)
            Dim item As ShipRecord = GameData.Index.GetItem(entry.ItemId)
            Dim material As ShipRecord = GameData.Index.GetItem(materialId)
            ' The affix number starts as a sum of the material id, the current island, the seed
            ' and the material's entry id. The same inputs therefore give the same outcome, and
            ' this sum also seeds the roll below.
            Dim affixId As Integer = material.Id + GameData.Text.CurrentIsland + GameData.Text.Seed + FindEntryIdByItem(materialId)
            Dim range As Integer = 0
            Dim chance As Integer = 0
            Dim picked As Boolean = False
            ' Weapons take affixes 1 to 8 and armor 1 to 6, each with a special chance equal to
            ' the item's Rank. Shields and helmets get range 6 with no special chance. Other
            ' categories leave range at 0, and the Mod below then raises an exception that the
            ' Catch turns into "".
            Select Case item.Category
                Case 1, 2, 3, 4, 5, 6, 7, 8
                    range = 8
                    chance = item.Rank
                Case 9, 10, 11
                    range = 6
                    chance = item.Rank
                Case 12, 13, 14
                    range = 6
            End Select
            If chance > 0 Then
                Dim rolls() As Integer = Calc.RandomInts(1, 1, 100, affixId)
                ' The special affix triggers when the roll is at most Rank * 5. Rank 4 gives a
                ' threshold of 20, so rolls from 1 to 20 succeed.
                If rolls(0) <= chance * 5 Then
                    Dim special As Integer = 0
                    Select Case item.Category
                        Case 1, 2, 3, 4, 5, 6, 7, 8
                            special = 9
                        Case 9, 10, 11
                            ' Armor picks one of the four resistance kinds from the roll. A roll
                            ' of 13 gives 7 + 1 = 8, and a roll of 20 gives 7 + 0 = 7.
                            special = 7 + (rolls(0) Mod 4)
                    End Select
                    'すでに所持している特技は使用できない
                    For Each owned As CounterTrio In affixes
                        With owned
                            ' A special kind the entry already has is cancelled, so the ordinary
                            ' range-based affix is used instead of a duplicate resistance or
                            ' critical affix.
                            If .ItemSerial = entryId AndAlso .Kind = special Then
                                special = 0
                                Exit For
                            End If
                        End With
                    Next
                    If special > 0 Then
                        picked = True
                        affixId = special
                    End If
                End If
            End If

            ' The fallback maps the starting sum into 1 to range. A sum of 1048 on a weapon gives
            ' 1 + 1048 Mod 8 = 1, and on armor 1 + 1048 Mod 6 = 5.
            If picked = False OrElse affixId = 0 Then
                affixId = 1 + affixId Mod range
            End If

            ' The affix is added before the material is removed. RemoveEntryByItem deletes the
            ' first entry with that item id, which is the same one FindEntryIdByItem used in the
            ' sum.
            Call AddAffix(entryId, affixId)
            Call RemoveEntryByItem(materialId)

            result = AffixName(entryId, affixId)
        Catch ex As Exception

        End Try
        Return result
    End Function

    ''' <summary>
    ''' Maps an affix display name as produced by AffixName to its effect text, regardless of item
    ''' category. Unknown names return "".
    ''' </summary>
    Public Function TranslateAffix(ByVal affixName As String) As String
        Dim result As String = ""
        Select Case affixName
            Case "鋭い"
                result = "攻撃力アップ"
            Case "重い"
                result = "重量アップ"
            Case "美しい"
                result = "売値アップ"
            Case "軽い"
                result = "重量ダウン"
            Case "鈍い"
                result = "攻撃力ダウン"
            Case "汚い"
                result = "売値ダウン"
            Case "上質"
                result = "命中アップ"
            Case "低質"
                result = "命中ダウン"
            Case "安定"
                result = "会心率アップ"
            Case "頑丈"
                result = "防御力アップ"
            Case "脆い"
                result = "防御力ダウン"
            Case "耐火"
                result = "火属性半減"
            Case "耐水"
                result = "水属性半減"
            Case "耐風"
                result = "風属性半減"
            Case "耐土"
                result = "土属性半減"
            Case "大きい"
                result = "回避アップ"
            Case "小さい"
                result = "回避ダウン"
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Names an affix number according to the category of the entry it belongs to, because the same
    ''' number means different things per category. A missing entry key or an unlisted number yields
    ''' "".
    ''' </summary>
    Public Function AffixName(ByVal entryId As Integer, ByVal affixId As Integer) As String
        Dim result As String = ""
        Try
            Dim entry As ItemEntry = items("ID" + entryId.ToString)
            Dim item As ShipRecord = GameData.Index.GetItem(entry.ItemId)
            Select Case item.Category
                Case 1, 2, 3, 4, 5, 6, 7, 8
                    Select Case affixId
                        Case AffixKind.Sharp
                            result = "鋭い"
                        Case AffixKind.Heavy
                            result = "重い"
                        Case AffixKind.Beautiful
                            result = "美しい"
                        Case AffixKind.Light
                            result = "軽い"
                        Case AffixKind.Dull
                            result = "鈍い"
                        Case AffixKind.Dirty
                            result = "汚い"
                        Case AffixKind.HighQuality
                            result = "上質"
                        Case AffixKind.LowQuality
                            result = "低質"
                        Case AffixKind.Stable
                            result = "安定"
                    End Select
                ' Helmets in categories 13 and 14 share the armor table, matching SumAffixLevel.
                ' Numbers 7 to 10 are the resistances checked by EntryHasResistance.
                Case 9, 10, 11, 13, 14
                    Select Case affixId
                        Case 1
                            result = "頑丈"
                        Case 2
                            result = "脆い"
                        Case 3
                            result = "重い"
                        Case 4
                            result = "軽い"
                        Case 5
                            result = "美しい"
                        Case 6
                            result = "汚い"
                        Case 7
                            result = "耐火"
                        Case 8
                            result = "耐水"
                        Case 9
                            result = "耐風"
                        Case 10
                            result = "耐土"
                    End Select
                Case 12
                    Select Case affixId
                        Case 1
                            result = "重い"
                        Case 2
                            result = "軽い"
                        Case 3
                            result = "美しい"
                        Case 4
                            result = "汚い"
                        Case 5
                            result = "大きい"
                        Case 6
                            result = "小さい"
                    End Select
            End Select
        Catch ex As Exception
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Lists the affixes of one entry as rows holding a zero-based position and the display name,
    ''' in collection order.
    ''' </summary>
    Public Function BuildAffixRows(ByVal entryId As Integer) As ArrayList
        Dim newRow As Row
        Dim index As Integer
        Dim rows As New ArrayList
        index = 0
        Try
            ' The keyed lookup raises an exception for an unknown entry, and the Catch then
            ' returns the empty list.
            Dim entry As ItemEntry = items("ID" + entryId.ToString)
            Dim item As ShipRecord = GameData.Index.GetItem(entry.ItemId)
            For Each affix As CounterTrio In affixes
                With affix
                    If .ItemSerial = entryId Then
                        newRow = New Row(1)
                        newRow.SetCell(0, index)
                        newRow.SetCell(1, AffixName(entryId, .Kind))
                        rows.Add(newRow)
                        index += 1
                    End If
                End With
            Next
        Catch ex As Exception

        End Try
        Return rows
    End Function

    ''' <summary>
    ''' Totals the signed steps one stat receives from an entry's affixes, with the meaning of each
    ''' Kind depending on the item category. Categories outside 1 to 14 never add anything.
    ''' </summary>
    Private Function SumAffixLevel(ByVal entryId As Integer, ByVal itemType As Integer, ByVal stat As StatKind) As Integer
        Dim level As Integer = 0
        For Each affix As CounterTrio In affixes
            With affix
                If .ItemSerial = entryId Then
                    Select Case itemType
                        Case 1, 2, 3, 4, 5, 6, 7, 8
                            If stat = StatKind.Attack Then
                                If .Kind = AffixKind.Sharp Then
                                    level += 1
                                ElseIf .Kind = AffixKind.Dull Then
                                    level -= 1
                                End If
                            ElseIf stat = StatKind.Weight Then
                                If .Kind = AffixKind.Heavy Then
                                    level += 1
                                ElseIf .Kind = AffixKind.Light Then
                                    level -= 1
                                End If
                            ElseIf stat = StatKind.Price Then
                                If .Kind = AffixKind.Beautiful Then
                                    level += 1
                                ElseIf .Kind = AffixKind.Dirty Then
                                    level -= 1
                                End If
                            ElseIf stat = StatKind.Accuracy Then
                                If .Kind = AffixKind.HighQuality Then
                                    level += 1
                                ElseIf .Kind = AffixKind.LowQuality Then
                                    level -= 1
                                End If
                            ElseIf stat = StatKind.FreeSlots Then
                                ' Every affix on the entry, whatever its kind, counts one toward
                                ' FreeSlots, so this level is the number of slots used.
                                level += 1
                            ElseIf stat = StatKind.Critical Then
                                If .Kind = AffixKind.Stable Then
                                    level += 1
                                End If
                            End If
                        Case 9, 10, 11, 13, 14
                            If stat = StatKind.Attack Then
                                ' For armor and helmets, kinds 1 and 2 move Attack, 3 and 4
                                ' Weight, and 5 and 6 Price. Kinds 7 to 10 change none of these
                                ' and only act as resistances.
                                If .Kind = 1 Then
                                    level += 1
                                ElseIf .Kind = 2 Then
                                    level -= 1
                                End If
                            ElseIf stat = StatKind.Weight Then
                                If .Kind = 3 Then
                                    level += 1
                                ElseIf .Kind = 4 Then
                                    level -= 1
                                End If
                            ElseIf stat = StatKind.Price Then
                                If .Kind = 5 Then
                                    level += 1
                                ElseIf .Kind = 6 Then
                                    level -= 1
                                End If
                            ElseIf stat = StatKind.FreeSlots Then
                                level += 1
                            End If
                        Case 12
                            ' Shields use a different layout: kinds 5 and 6 move Attack, 1 and 2
                            ' Weight, and 3 and 4 Price.
                            If stat = StatKind.Attack Then
                                If .Kind = 5 Then
                                    level += 1
                                ElseIf .Kind = 6 Then
                                    level -= 1
                                End If
                            ElseIf stat = StatKind.Weight Then
                                If .Kind = 1 Then
                                    level += 1
                                ElseIf .Kind = 2 Then
                                    level -= 1
                                End If
                            ElseIf stat = StatKind.Price Then
                                If .Kind = 3 Then
                                    level += 1
                                ElseIf .Kind = 4 Then
                                    level -= 1
                                End If
                            ElseIf stat = StatKind.FreeSlots Then
                                level += 1
                            End If
                    End Select
                End If
            End With
        Next
        ' Levels are clamped to -4 through 4 so they stay within the tables in ComputeStatValue.
        ' Five Sharp affixes give level 4, not 5. FreeSlots is not clamped because it is a plain
        ' count.
        If stat <> StatKind.FreeSlots Then
            If level < -4 Then
                level = -4
            ElseIf level > 4 Then
                level = 4
            End If
        End If
        Return level
    End Function

    ''' <summary>
    ''' Turns a catalog record and an already summed affix level into one stat value. The tables use
    ''' Fix, which truncates toward zero.
    ''' </summary>
    Public Function ComputeStatValue(ByVal item As ShipRecord, ByVal stat As StatKind, ByVal level As Integer) As Integer
        Dim result As Integer = 0
        Select Case stat
            Case StatKind.Attack
                ' Shield attack moves one point per level and never drops below 0. Power 3 at
                ' level -4 gives 0.
                If item.Category = 12 Then
                    result = item.Power + level
                    If result < 0 Then
                        result = 0
                    End If
                Else
                    ' Other attack values scale by table. With Power 50, levels -4 to -1 give 10,
                    ' 30, 40 and 45, level 1 gives 55, level 2 gives 70, level 3 gives 100, and
                    ' level 4 gives 150.
                    Select Case level
                        Case Is <= -4
                            result = item.Power - Fix(item.Power * 0.8)
                        Case -3
                            result = item.Power - Fix(item.Power * 0.4)
                        Case -2
                            result = item.Power - Fix(item.Power * 0.2)
                        Case -1
                            result = item.Power - Fix(item.Power * 0.1)
                        Case 0
                            result = item.Power
                        Case 1
                            result = item.Power + Fix(item.Power * 0.1)
                        Case 2
                            result = item.Power + Fix(item.Power * 0.4)
                        Case 3
                            result = item.Power * 2
                        Case Else
                            result = item.Power * 3
                    End Select
                End If
            Case StatKind.Accuracy
                ' Each level adds or removes 3 points, so Accuracy 70 at level -2 becomes 64.
                result = item.Accuracy + (level * 3)
            Case StatKind.Critical
                result = level
            Case StatKind.Price
                ' Price uses the same steps as attack. A BasePrice of 200 at level 2 gives 280,
                ' and at level -3 gives 120.
                Select Case level
                    Case Is <= -4
                        result = item.BasePrice - Fix(item.BasePrice * 0.8)
                    Case -3
                        result = item.BasePrice - Fix(item.BasePrice * 0.4)
                    Case -2
                        result = item.BasePrice - Fix(item.BasePrice * 0.2)
                    Case -1
                        result = item.BasePrice - Fix(item.BasePrice * 0.1)
                    Case 0
                        result = item.BasePrice
                    Case 1
                        result = item.BasePrice + Fix(item.BasePrice * 0.1)
                    Case 2
                        result = item.BasePrice + Fix(item.BasePrice * 0.4)
                    Case 3
                        result = item.BasePrice * 2
                    Case Else
                        result = item.BasePrice * 3
                End Select
            Case StatKind.FreeSlots
                ' Base slot count minus the affixes already attached. SlotCount 3 with 2 affixes
                ' leaves 1.
                result = item.SlotCount - level
            Case StatKind.Weight
                ' Weight changes by ten percent per level and is then truncated. Weight 12 at
                ' level -2 gives Fix(9.6) = 9, and at level 3 gives Fix(15.6) = 15.
                result = Fix(item.Weight * ((10 + level) / 10))
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Derives the level from the entry's affixes and then applies the base overload. Every
    ''' entry-based stat in this class goes through this path.
    ''' </summary>
    Public Function ComputeStatValue(ByVal item As ShipRecord, ByVal entryId As Integer, ByVal stat As StatKind) As Integer
        Dim result As Integer = 0
        Dim level As Integer = SumAffixLevel(entryId, item.Category, stat)
        result = ComputeStatValue(item, stat, level)
        Return result
    End Function

    Public Function MaxEntryCount() As Integer
        Return MaxEntries
    End Function

    ''' <summary>
    ''' Returns the lowest id from 1 to MaxEntries not used by any entry. It rescans the whole
    ''' collection for each candidate, and returns 0 once all 255 are taken.
    ''' </summary>
    Private Function FindFreeEntryId() As Integer
        Dim result As Integer = 0
        Dim found As Boolean
        Dim candidate As Integer

        found = False
        For candidate = 1 To MaxEntries
            found = False
            For Each entry As ItemEntry In items
                With entry
                    If .EntryId = candidate Then
                        found = True
                        Exit For
                    End If
                End With
            Next
            If found = False Then
                result = candidate
                Exit For
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Same lowest-free search as FindFreeEntryId, over affix ids 1 to 10000.
    ''' </summary>
    Private Function FindFreeAffixId() As Integer
        Dim result As Integer = 0
        Dim found As Boolean
        Dim candidate As Integer

        found = False
        For candidate = 1 To 10000
            found = False
            For Each affix As CounterTrio In affixes
                With affix
                    If .Id = candidate Then
                        found = True
                        Exit For
                    End If
                End With
            Next
            If found = False Then
                result = candidate
                Exit For
            End If
        Next

        Return result
    End Function

    Public Function GetEntryCount() As Integer
        Return items.Count
    End Function

    ''' <summary>
    ''' Creates an unowned entry for a catalog item under the lowest free id and returns that id.
    ''' The 0 that FindFreeEntryId returns when full is used as is.
    ''' </summary>
    Public Function AddItemEntry(ByVal itemId As Integer) As Integer
        Dim entryId As Integer = FindFreeEntryId()
        Dim entry As ItemEntry
        entry = New ItemEntry("ID" + entryId.ToString)
        With entry
            .EntryId = entryId
            .ItemId = itemId
            .OwnerId = 0
        End With
        items.Add(entry, "ID" + entryId.ToString)

        Return entryId
    End Function

    ''' <summary>
    ''' Removes by key and swallows the exception for an unknown id. Affixes of the entry are kept.
    ''' </summary>
    Public Sub RemoveEntry(ByVal entryId As Integer)
        Try
            items.Remove("ID" + entryId.ToString)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Removes only the first entry holding itemId. The Exit For right after Remove stops the
    ''' enumeration before it can continue over the changed collection.
    ''' </summary>
    Public Sub RemoveEntryByItem(ByVal itemId As Integer)
        For Each entry As ItemEntry In items
            With entry
                If .ItemId = itemId Then
                    items.Remove("ID" + .EntryId.ToString)
                    Exit For
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Stores the affix number given, without checking it against the category or the free slots,
    ''' under a fresh affix id tied to entryId.
    ''' </summary>
    Public Sub AddAffix(ByVal entryId As Integer, ByVal affixId As Integer)
        Dim affix As CounterTrio
        Dim newId As Integer = FindFreeAffixId()
        affix = New CounterTrio("ID" + newId.ToString)
        With affix
            .Id = newId
            .ItemSerial = entryId
            .Kind = affixId
        End With
        affixes.Add(affix, "ID" + newId.ToString)
    End Sub

    ''' <summary>
    ''' Removes by key every affix whose ItemSerial equals entryId.
    ''' </summary>
    Public Sub RemoveAffixesOf(ByVal entryId As Integer)
        For Each affix As CounterTrio In affixes
            With affix
                If .ItemSerial = entryId Then
                    affixes.Remove("ID" + .Id.ToString)
                End If
            End With
        Next

    End Sub

    ''' <summary>
    ''' Counts the affixes attached to an entry. The count is returned as an Object holding a
    ''' number.
    ''' </summary>
    Public Function CountAffixes(ByVal entryId As Integer) As Object
        Dim count As Object = 0

        For Each affix As CounterTrio In affixes
            With affix
                If .ItemSerial = entryId Then
                    count += 1
                End If
            End With
        Next

        Return count
    End Function


    ''' <summary>
    ''' Looks the category label up in GameData.Index's equipment categories. It returns "" for an
    ''' unknown id.
    ''' </summary>
    Public Function GetCategoryName(ByVal categoryId As Integer) As String
        Dim result As String = ""
        Dim categories As Collection
        categories = GameData.Index.GetEquipmentCategories()
        For Each pair As IdLabelPair In categories
            With pair
                If .Id = categoryId Then
                    result = .Label
                    Exit For
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Builds a text that starts with a header line and gets one appended line per job whose
    ''' weapon, armor, shield or helmet category equals categoryId.
    ''' </summary>
    Public Function GetEquipableJobs(ByVal categoryId As Integer) As String
        Dim jobs As Collection
        Dim result As String = "装備可能職種"
        jobs = GameData.Index.GetJobs()
        For Each job As StatBlock3 In jobs
            Dim canEquip As Boolean
            With job
                canEquip = False
                If .WeaponCategory = categoryId Then
                    canEquip = True
                ElseIf .ArmorCategory = categoryId Then
                    canEquip = True
                ElseIf .ShieldCategory = categoryId Then
                    canEquip = True
                ElseIf .HelmetCategory = categoryId Then
                    canEquip = True
                End If
                If canEquip Then
                    Dim label As String = ""
                    label = .Name
                    ' Gender 1 gets the (男) suffix, and every other value gets (女).
                    If .Gender = 1 Then
                        label += "(男)"
                    Else
                        label += "(女)"
                    End If

                    result = Calc.AppendLine(result, label)
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' True if any entry holds this catalog item, whether owned or not.
    ''' </summary>
    Public Function HasItemEntry(ByVal itemId As Integer) As Boolean
        Dim result As Boolean = False
        For Each entry As ItemEntry In items
            With entry
                If .ItemId = itemId Then
                    result = True
                    Exit For
                End If
            End With
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns the affix-adjusted price of an entry and deletes it together with its affixes. It
    ''' returns 0 if the id is unknown.
    ''' </summary>
    Public Function TakeEntry(ByVal entryId As Integer) As Integer
        Dim result As Integer = 0
        Dim item As ShipRecord

        For Each entry As ItemEntry In items
            With entry
                item = GameData.Index.GetItem(.ItemId)
                If .EntryId = entryId Then
                    ' The price must be read before the removals below, because it depends on the
                    ' entry's affixes.
                    result = ComputeStatValue(item, .EntryId, StatKind.Price)
                    Exit For
                End If
            End With
        Next

        '消耗品として消費
        Call RemoveEntry(entryId)
        ' Affixes are cleared here because RemoveEntry leaves them, and a later entry reusing this
        ' id would otherwise inherit them.
        Call RemoveAffixesOf(entryId)

        Return result
    End Function

    ''' <summary>
    ''' Lists unowned entries outside category 17 with their stats, using Row(8) with the entry id
    ''' in cell 8. The category label comes from GameData.Player rather than GetCategoryName.
    ''' </summary>
    Public Function BuildUnequippedRows() As ArrayList
        Dim rows As New ArrayList
        Dim newRow As Row
        Dim item As ShipRecord
        For Each entry As ItemEntry In items
            With entry
                item = GameData.Index.GetItem(.ItemId)
                If .OwnerId = 0 AndAlso item.Category <> 17 Then
                    newRow = New Row(8)
                    newRow.SetCell(0, 0)
                    newRow.SetCell(1, item.Name)
                    newRow.SetCell(2, GameData.Player.GetCategoryName(item.Category))
                    newRow.SetCell(3, ComputeStatValue(item, .EntryId, StatKind.Attack))
                    newRow.SetCell(4, ComputeStatValue(item, .EntryId, StatKind.Accuracy))
                    newRow.SetCell(5, ComputeStatValue(item, .EntryId, StatKind.Weight))
                    newRow.SetCell(6, ComputeStatValue(item, .EntryId, StatKind.FreeSlots))
                    newRow.SetCell(7, ComputeStatValue(item, .EntryId, StatKind.Price))
                    newRow.SetCell(8, .EntryId)
                    rows.Add(newRow)
                End If
            End With
        Next
        Return rows
    End Function

    ''' <summary>
    ''' Lists unowned entries that still have at least one free affix slot. SlotCount 3 with 3
    ''' affixes leaves 0, so that entry is not listed.
    ''' </summary>
    Public Function BuildEnhanceableRows() As ArrayList
        Dim rows As New ArrayList
        Dim newRow As Row
        Dim item As ShipRecord
        For Each entry As ItemEntry In items
            With entry
                item = GameData.Index.GetItem(.ItemId)
                If .OwnerId = 0 AndAlso ComputeStatValue(item, .EntryId, StatKind.FreeSlots) > 0 Then
                    newRow = New Row(8)
                    newRow.SetCell(0, 0)
                    newRow.SetCell(1, item.Name)
                    newRow.SetCell(2, GameData.Player.GetCategoryName(item.Category))
                    newRow.SetCell(3, ComputeStatValue(item, .EntryId, StatKind.Attack))
                    newRow.SetCell(4, ComputeStatValue(item, .EntryId, StatKind.Accuracy))
                    newRow.SetCell(5, ComputeStatValue(item, .EntryId, StatKind.Weight))
                    newRow.SetCell(6, ComputeStatValue(item, .EntryId, StatKind.FreeSlots))
                    newRow.SetCell(7, ComputeStatValue(item, .EntryId, StatKind.Price))
                    newRow.SetCell(8, .EntryId)
                    rows.Add(newRow)
                End If
            End With
        Next
        Return rows
    End Function

    ''' <summary>
    ''' Groups category 16 entries by item id. Cell 2 counts the entries and cell 3 holds the item
    ''' id for the caller to pass to TryEnhanceItem.
    ''' </summary>
    Public Function BuildMaterialRows() As ArrayList
        Dim rows As New ArrayList
        Dim newRow As Row
        For Each entry As ItemEntry In items
            With entry
                Dim item As ShipRecord = GameData.Index.GetItem(.ItemId)
                If item.Category = 16 Then
                    Dim found As Boolean = False
                    For Each existing As Row In rows
                        If CInt(existing.Cell(3)) = .ItemId Then
                            found = True
                            existing.SetCell(2, CInt(existing.Cell(2)) + 1)
                            Exit For
                        End If
                    Next
                    If found = False Then
                        newRow = New Row(3)
                        newRow.SetCell(0, 0)
                        newRow.SetCell(1, item.Name)
                        newRow.SetCell(2, 1)
                        newRow.SetCell(3, .ItemId)
                        rows.Add(newRow)
                    End If
                End If
            End With
        Next
        Return rows
    End Function

    ''' <summary>
    ''' Does the same as AssignEquipOwner: it sets the owner of the first matching entry without any
    ''' checks.
    ''' </summary>
    Public Sub EquipItem(ByVal ownerId As Integer, ByVal entryId As Integer)
        For Each entry As ItemEntry In items
            With entry
                If .EntryId = entryId Then
                    .OwnerId = ownerId
                    Exit For
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Adds one Row(6) for each entry of the given category other than excludeId. No cells are set
    ''' on these rows.
    ''' </summary>
    Public Function ListSameCategoryOthers(ByVal itemType As Integer, ByVal excludeId As Integer) As ArrayList
        Dim newRow As Row
        Dim rows As New ArrayList
        Dim current As ItemEntry
        Dim item As ShipRecord
        For Each current In items
            With current
                item = GameData.Index.GetItem(.ItemId)
                If item.Category = itemType AndAlso .EntryId <> excludeId Then
                    newRow = New Row(6)
                    rows.Add(newRow)
                End If
            End With
        Next
        Return rows
    End Function

    ''' <summary>
    ''' Changes go straight to the counter that SerializeState saves as the first field.
    ''' </summary>
    Public Sub AddSecretBooks(ByVal amount As Integer)
        secretBookCounter.AddValue(amount)
    End Sub

    Public Sub SpendSecretBooks(ByVal amount As Integer)
        secretBookCounter.Subtract(amount)
    End Sub

    ''' <summary>
    ''' CInt converts the counter's value to Integer for callers.
    ''' </summary>
    Public Function GetSecretBooks() As Integer
        Return CInt(secretBookCounter.GetValue())
    End Function

End Class
