-- BST-03: the kit line of position 2 of the order confirmation as the document holds it: name, unit, prices, order, kind
UPDATE KHKVKBelegeStuecklisten SET Bezeichnung1 = 'Karton 12er', Bezeichnung2 = 'braun', MengeBasiseinheit = 'Stk', MengeBasisNKS = 0,
    Einzelpreis = 1.25, Gesamtpreis = 25, Preiseinheit = 1, Referenz = 0, Sortierung = 1, StuecklistenTyp = 0
WHERE Mandant = 1 AND BelPosStID = 1021
GO
