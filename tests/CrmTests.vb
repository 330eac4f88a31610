''' <summary>
''' Exercises the CRM routines of the menu object against a fresh TestDb, starting from the
''' organisations and the contact seeded in the constructor. Each test calls db.Menu and then checks
''' the tables directly through db.Rows or the Organig helper. Organisations in organig point at
''' contacts in contatti through og_contatto. The tests pin down how those links are read, searched,
''' created, cleared and propagated, and how mail settings move to emailconf. They also cover how
''' activities take their numbers from tabnuma and how placeholder leads and operator relations are
''' made. xUnit builds a new instance, and so a new database, for every test, so no test sees
''' another's writes.
''' </summary>
Public Class CrmTests
  Implements IDisposable

  ''' <summary>
  ''' One TestDb per test instance; Dispose releases it when the test ends.
  ''' </summary>
  Private ReadOnly db As New TestDb

  Public Sub New()
    ' organisation 1 of PROVA linked to contact 7; 2 orphan; 3 of ALTRA linked to a missing contact
    db.Exec("INSERT INTO contatti (co_progr, co_descont, co_descont2, co_citta) VALUES (7, 'Rossi', 'Mario', 'Milano');" &
            "INSERT INTO organig (codditt, og_progr, og_contatto, og_descont, og_descont2, og_citta, og_cap, og_coperat, og_email, og_nomeserv, og_portaserv, og_securec) " &
            "VALUES ('PROVA', 1, 7, 'Rossi', 'Mario', 'Torino', '10100', 'mario', 'm@x.it', 'smtp.x.it', 25, 'S');" &
            "INSERT INTO organig (codditt, og_progr, og_contatto, og_descont, og_descont2, og_cap, og_coperat) VALUES ('PROVA', 2, 0, 'Bianchi', 'Anna', '20100', 'anna');" &
            "INSERT INTO organig (codditt, og_progr, og_contatto, og_descont) VALUES ('ALTRA', 3, 99, 'Verdi')")
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    db.Dispose()
  End Sub

  ''' <summary>
  ''' Rereads organisation lProgr of TestDb.Ditta from the database on each call, so assertions see
  ''' what the menu wrote rather than a stale row; an unknown progressive makes Rows(0) throw.
  ''' </summary>
  Private Function Organig(ByVal lProgr As Integer) As DataRow
    Dim dtt As DataTable = Nothing
    db.Menu.RitornaOrganizzazioneDaProgressivo(TestDb.Ditta, lProgr, dtt)
    Return dtt.Rows(0)
  End Function

  <Fact>
  Public Sub OrganizzazioniEContatti_Letture()
    Dim dtt As DataTable = Nothing
    Assert.True(db.Menu.CaricaOrganizzazioni(dtt))
    ' All three seeded organisations come back, the ALTRA one included, so this load is not
    ' limited to one company.
    Assert.Equal(3, dtt.Rows.Count)
    Assert.True(db.Menu.VerificaPresenzaOrganizzazioni())
    Assert.True(db.Menu.VerificaPresenzaContatti())
    ' Only organisation 2 counts as an orphan: its og_contatto is 0, while organisation 3 points
    ' at contact 99, which does not exist.
    db.Menu.RitornaOrganizzazioniOrfane(dtt)
    Assert.Equal(2, NTSCInt(dtt.Rows(0)("og_progr")))
    db.Menu.RitornaOrganizzazioniCollegamentiInesistenti(dtt)
    ' Broken links cover both cases, a zero link and a missing contact, giving 2 and 3; the rows
    ' are sorted here because their order is not fixed.
    Assert.Equal({2, 3}, dtt.Rows.Cast(Of DataRow).Select(Function(r) NTSCInt(r("og_progr"))).OrderBy(Function(n) n))
    db.Menu.RitornaOrganizzazioniCollegateAContatto(7, dtt)
    Assert.Equal("Torino", dtt.Rows(0)("og_citta"))
    Assert.Equal("Rossi", Organig(1)("og_descont"))
  End Sub

  <Fact>
  Public Sub CercaContatti_NonDistingueMaiuscole()
    Dim dtt As DataTable = Nothing
    ' Case and the trailing blank are ignored, so the upper-case term still matches the seeded
    ' contact.
    db.Menu.CercaContattiPerNomeCognome("MARIO ", "", dtt)
    Assert.Equal(1, dtt.Rows.Count)
    ' Two empty terms act as no filter and return every contact.
    db.Menu.CercaContattiPerNomeCognome("", "", dtt)
    Assert.Equal(1, dtt.Rows.Count)
    ' The exact search also ignores case when both terms are given.
    db.Menu.CercaContattiPerNomeCognomeEsatto("mario", "ROSSI", dtt)
    Assert.Equal(1, dtt.Rows.Count)
    ' With the surname passed as the first term and an empty second term, the exact search finds
    ' nothing.
    db.Menu.CercaContattiPerNomeCognomeEsatto("Rossi", "", dtt)
    Assert.Equal(0, dtt.Rows.Count)
  End Sub

  <Fact>
  Public Sub AzzeraContattiSuOrganizzazioni_TutteOrfane()
    Dim dtt As DataTable = Nothing
    ' Clearing runs over every company, so afterwards all three organisations are orphans.
    Assert.True(db.Menu.AzzeraContattiSuOrganizzazioni())
    db.Menu.RitornaOrganizzazioniOrfane(dtt)
    Assert.Equal(3, dtt.Rows.Count)
  End Sub

  <Fact>
  Public Sub CreaNuovoContatto_DaOrganizzazioneECollega()
    ' The new contact takes the next progressive after the highest one (7 + 1 = 8), copies the
    ' organisation's og_descont and is written back into organisation 2's og_contatto.
    Assert.Equal(8, db.Menu.CreaNuovoContatto(Organig(2)))
    Assert.Equal("Bianchi", db.Rows("SELECT co_descont FROM contatti WHERE co_progr = 8")(0)(0))
    Assert.Equal(8, NTSCInt(Organig(2)("og_contatto")))
  End Sub

  <Fact>
  Public Sub CollegaOrganizzazioneAContatto_RiempieVuotiEPropaga()
    ' the placeholder lead organisation of contact 7 goes once a real one is linked
    db.Exec("INSERT INTO organig (codditt, og_progr, og_contatto, og_codlead) VALUES ('PROVA', 4, 7, -1); UPDATE organig SET og_sesso = 'F' WHERE og_progr = 2")
    Dim dttCo As DataTable = db.Menu.OpenRecordset("SELECT * FROM contatti WHERE co_progr = 7")
    ' The contact row comes from OpenRecordset, so the call receives a row of the contatti table
    ' itself.
    Assert.True(db.Menu.CollegaOrganizzazioneAContatto(Organig(2), dttCo.Rows(0)))
    Dim co As DataRow = db.Rows("SELECT * FROM contatti WHERE co_progr = 7")(0)
    ' Linking fills only the contact's empty fields: its own surname stays, while its missing
    ' postal code is taken from organisation 2.
    Assert.Equal("Rossi", co("co_descont"))
    Assert.Equal("20100", co("co_cap"))
    ' the contact's values go back to every organisation linked to it
    Assert.Equal("Rossi", Organig(2)("og_descont"))
    Assert.Equal("F", Organig(2)("og_sesso"))
    ' Organisation 1's own city is overwritten with the contact's, even though organisation 1 was
    ' not the one being linked.
    Assert.Equal("Milano", Organig(1)("og_citta"))
    Assert.Equal(0, db.Rows("SELECT * FROM organig WHERE og_progr = 4").Count)
  End Sub

  <Fact>
  Public Sub AggiornaContattoDaOrganizzazione_CopiaEPropaga()
    ' Organisation 5 shares contact 7 with organisation 1 and starts with a different city.
    db.Exec("INSERT INTO organig (codditt, og_progr, og_contatto, og_codlead, og_citta) VALUES ('PROVA', 5, 7, 3, 'Roma')")
    ' Updating from organisation 1 copies its city into contact 7 and from there onto organisation
    ' 5, so both end with organisation 1's city.
    Assert.True(db.Menu.AggiornaContattoDaOrganizzazione(TestDb.Ditta, 1))
    Assert.Equal("Torino", db.Rows("SELECT co_citta FROM contatti WHERE co_progr = 7")(0)(0))
    Assert.Equal("Torino", Organig(5)("og_citta"))
  End Sub

  <Fact>
  Public Sub EliminaOrganizzazioniLeadFittizio_SoloSeNonUnica()
    ' Contact 7 has a real organisation (1) beside placeholder 4; contact 8 has only placeholder
    ' 6.
    db.Exec("INSERT INTO organig (codditt, og_progr, og_contatto, og_codlead) VALUES ('PROVA', 4, 7, -1);" &
            "INSERT INTO organig (codditt, og_progr, og_contatto, og_codlead) VALUES ('ALTRA', 6, 8, -1)")
    ' Both deletions run on a connection the test opens, and the Using block closes it.
    Using conn = db.Menu.ApriDB()
      Assert.True(db.Menu.EliminaOrganizzazioniLeadFittizio(7, conn))
      ' True is returned even when nothing is deleted: a contact's only organisation is kept
      ' although its lead is the placeholder.
      Assert.True(db.Menu.EliminaOrganizzazioniLeadFittizio(8, conn))
    End Using
    Assert.Equal(0, db.Rows("SELECT * FROM organig WHERE og_progr = 4").Count)
    Assert.Equal(1, db.Rows("SELECT * FROM organig WHERE og_progr = 6").Count)
  End Sub

  <Fact>
  Public Sub ConfigurazionePosta_TrasferitaSuEmailconf()
    ' Nothing has been moved to emailconf yet.
    Assert.False(db.Menu.VerificaDatiTrasferiti())
    Dim dtt As DataTable = db.Menu.RitornaConfigurazioniPostaOrganig()
    ' Only organisation 1 carries server settings.
    Assert.Equal(1, dtt.Rows.Count)
    Assert.True(db.Menu.AggiungiConfigurazioneEmailDaOrganig(dtt.Rows(0)))
    ' Adding the same configuration twice still leaves a single emailconf row.
    Assert.True(db.Menu.AggiungiConfigurazioneEmailDaOrganig(dtt.Rows(0)))
    Dim em As DataRowCollection = db.Rows("SELECT * FROM emailconf")
    Assert.Equal(1, em.Count)
    Assert.Equal("smtp.x.it", em(0)("em_nomeserv"))
    Assert.True(db.Menu.VerificaDatiTrasferiti())
    Assert.True(db.Menu.SvuotaConfigurazionePostaSuOrganig())
    ' After clearing, no organisation offers mail settings and organisation 1's port reads 0; the
    ' sum checks both at once.
    Assert.Equal(0, db.Menu.RitornaConfigurazioniPostaOrganig().Rows.Count + NTSCInt(Organig(1)("og_portaserv")))
  End Sub

  <Fact>
  Public Sub CancellaOpzioniRegistroConfigurazionePosta_CancellaSoloQuelle()
    db.Exec("INSERT INTO regprop (rp_ditta, rp_liv1, rp_liv2, rp_liv3, rp_nomprop, rp_valore) VALUES ('', 'BSEMGMAI', 'OPZIONIUT', '.', 'PWD', 'x');" &
            "INSERT INTO regprop (rp_ditta, rp_liv1, rp_liv2, rp_liv3, rp_nomprop, rp_valore) VALUES ('', 'BSEMGMAI', 'OPZIONIUT', '.', 'FIRMA', 'y')")
    ' Only the PWD option under BSEMGMAI/OPZIONIUT is removed; FIRMA survives.
    Assert.True(db.Menu.CancellaOpzioniRegistroConfigurazionePosta())
    Assert.Equal({"FIRMA"}, db.Rows("SELECT rp_nomprop FROM regprop").Cast(Of DataRow).Select(Function(r) r(0)))
  End Sub

  <Fact>
  Public Sub Attivita_TipoDefaultENumerazione()
    db.Exec("INSERT INTO tabtaco (codditt, tb_codtaco, tb_deftel, tb_defmail) VALUES ('PROVA', 3, 'N', 'S');" &
            "INSERT INTO tabnuma (codditt, tb_numtipo, tb_numserie, tb_numanno, tb_numprog) VALUES ('PROVA', 'C7', ' ', 0, 41)")
    ' The mail default is the tabtaco row with tb_defmail S; no row has tb_deftel S, so the phone
    ' lookup yields 0.
    Assert.Equal(3, db.Menu.RitornaTipoAttivitaDefault(TestDb.Ditta, "mail"))
    Assert.Equal(0, db.Menu.RitornaTipoAttivitaDefault(TestDb.Ditta, "tel"))
    Dim dtt As DataTable = db.Menu.OpenRecordset("SELECT * FROM cract WHERE 1 = 0")
    ' Values fill cract's leading columns by position; ca_codcrac is 0, so the save assigns the
    ' number.
    dtt.Rows.Add("PROVA", 0, "mario", New Date(2026, 12, 1), 9.5D)
    ' The C7 numerator stood at 41, so the new activity becomes 42 in both cract and cractopp, and
    ' 42 is stored back as the counter.
    Assert.True(db.Menu.SalvaNuovaAttivita(dtt))
    Assert.Equal("mario", db.Rows("SELECT ca_opnome FROM cract WHERE ca_codcrac = 42")(0)(0))
    Assert.Equal(New Date(2026, 12, 1), db.Rows("SELECT cap_dataes FROM cractopp WHERE cap_codcrac = 42")(0)(0))
    Assert.Equal(42, NTSCInt(db.Rows("SELECT tb_numprog FROM tabnuma")(0)(0)))
  End Sub

  <Fact>
  Public Sub SalvaNuovaAttivita_ErroreAnnullaTutto()
    ' activity 1 exists already: the insert fails and the numerator rolls back
    db.Exec("INSERT INTO cract (codditt, ca_codcrac) VALUES ('PROVA', 1)")
    Dim dtt As DataTable = db.Menu.OpenRecordset("SELECT * FROM cract WHERE 1 = 0")
    dtt.Rows.Add("PROVA", 0, "mario", New Date(2026, 12, 1), 0)
    ' The failed insert reaches the caller as NTSException.
    Assert.Throws(Of NTSException)(Function() db.Menu.SalvaNuovaAttivita(dtt))
    ' Neither a tabnuma row nor a cractopp row is left, so the numbering and the inserts are
    ' undone together.
    Assert.Equal(0, db.Rows("SELECT * FROM tabnuma").Count + db.Rows("SELECT * FROM cractopp").Count)
  End Sub

  <Fact>
  Public Sub Lead_FittizioEAccessi()
    db.Exec("INSERT INTO tabanaz (codditt) VALUES ('PROVA'); INSERT INTO tabanaz (codditt) VALUES ('ALTRA');" &
            "INSERT INTO leads (codditt, le_codlead, le_descr1) VALUES ('ALTRA', -1, 'esistente');" &
            "INSERT INTO acclead (codditt, opcr_codlead, opcr_opnome) VALUES ('PROVA', 5, 'guest');" &
            "UPDATE organig SET og_codlead = 5 WHERE og_progr = 2")
    Assert.True(db.Menu.GeneraLeadFittizio())
    ' Run twice: ALTRA already has lead -1 and PROVA gets one on the first call, so the count
    ' stays at one per company in tabanaz.
    Assert.True(db.Menu.GeneraLeadFittizio())
    Assert.Equal(2, db.Rows("SELECT * FROM leads WHERE le_codlead = -1").Count)
    ' The generated placeholder carries a fixed description.
    Assert.Equal("Lead Fittizio", db.Rows("SELECT le_descr1 FROM leads WHERE codditt = 'PROVA'")(0)(0))
    Assert.Equal(1, db.Menu.TrovaAccessiLeadDaLead(TestDb.Ditta, 5).Rows.Count)
    ' The operator name is matched regardless of case, and the result gives og_coperat of
    ' organisation 2, whose lead 5 holds the access.
    Assert.Equal("anna", db.Menu.TrovaOperatoriGuestDaAccessiLead("GUEST").Rows(0)("og_coperat"))
  End Sub

  <Fact>
  Public Sub CreaRelazione_RigheSpeculariORiattiva()
    db.Exec("INSERT INTO operat (opnome, opsutipouser) VALUES ('anna', 'S'); INSERT INTO operat (opnome, opsutipouser) VALUES ('mario', 'S');" &
            "INSERT INTO operat (opnome, opsutipouser) VALUES ('ospite', 'N')")
    ' The relation is refused when the second operator's opsutipouser is N.
    Assert.False(db.Menu.CreaRelazione("anna", "ospite"))
    Assert.True(db.Menu.CreaRelazione("anna", "mario"))
    ' A successful call writes two mirrored rows, ids 1 and 2, both active.
    Assert.Equal(2, db.Rows("SELECT * FROM surelaz WHERE sur_relid IN (1, 2) AND sur_attiva = 'S'").Count)
    db.Exec("UPDATE surelaz SET sur_attiva = 'N'")
    ' Calling again after both rows were deactivated must end with exactly two active rows.
    Assert.True(db.Menu.CreaRelazione("anna", "mario"))
    Assert.Equal(2, db.Rows("SELECT * FROM surelaz WHERE sur_attiva = 'S'").Count)
  End Sub
End Class
