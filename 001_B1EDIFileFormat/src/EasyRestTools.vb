Imports IXVINOR_ClassLib

''' <summary>
''' Groups the data structures used to read sales tickets and to write EDI menu, family and supplier
''' records, plus shared lookups run against an SAP Business One company.
''' </summary>
Public Class EasyRestTools
#Region "StructureDeDonnées"
    ''' <summary>
    ''' Pairs an item code with a Hashtable that the constructor creates empty. The implicit
    ''' parameterless constructor of a structure leaves stock as Nothing, so only instances built
    ''' with New(code) can take entries right away.
    ''' </summary>
    Public Structure StockArticle
        Public article As String
        Public stock As Hashtable
        Public Sub New(ByVal un_article As String)
            article = un_article
            stock = New Hashtable
        End Sub
    End Structure
    ''' <summary>
    ''' One sales ticket with its payments (pays, of Pay) and its lines (ligs, of Lig). Nothing here
    ''' creates the two collections, and the methods below dereference them without a check, so both
    ''' must be assigned before any method is called. Collection is a reference type, so copies of
    ''' this structure share the same collections, and a line added through one copy shows in all of
    ''' them.
    ''' </summary>
    Public Structure Ticket

        Public numero As String
        Public NumLigneSource As Integer
        Public client As String
        Public tdate As String
        Public EcartTVA5 As Double
        Public EcartTVA10 As Double
        Public pays As Collection
        Public ligs As Collection
        ''' <summary>
        ''' Adds a balancing line when payments and lines disagree: the sum of payments minus the
        ''' sum of each line's totalTTC rounded to cents. Example: payments of 20.00 and 5.50
        ''' against lines of 12.345 and 12.00 give 25.50 - (12.35 + 12.00) = 1.15, so a line with
        ''' puHT 1.15, quantity 1 and code C0 is appended. An underpayment gives a negative puHT.
        ''' </summary>
        Public Sub transformeTropPercuEnLigne(ByVal codearticleTP As String)
            Dim montant As Double = 0
            ' With no payments nothing is summed and montant stays 0, so a ticket without payments
            ' never gets a balancing line, whatever its lines hold.
            If Me.pays.Count > 0 Then
                For Each p As Pay In Me.pays
                    montant += p.montant
                Next
                For Each l As Lig In Me.ligs
                    montant -= Math.Round(l.totalTTC, 2, MidpointRounding.AwayFromZero)
                Next
            End If
            ' Rounding again removes binary noise left by the subtractions, so a difference such
            ' as 0.0000000001 counts as zero and adds no line.
            montant = Math.Round(montant, 2, MidpointRounding.AwayFromZero)
            ' True for any nonzero rounded difference, positive or negative.
            If montant > 0 Or montant < 0 Then
                Dim l As New Lig
                l.codearticle = codearticleTP
                l.puHT = montant
                l.quantite = 1
                ' Code C0 keeps the added line out of calculLigneEcartTVA, which only looks at C3
                ' and C5. ApplyCostingCode is turned off here, though Lig defaults it to True.
                l.codeTVA = "C0"
                l.Nomencalature = 0
                l.ApplyCostingCode = False
                Me.ligs.Add(l)
            End If
        End Sub
        ''' <summary>
        ''' Computes, per VAT code, the stored TTC total minus the sum of TTC values recomputed per
        ''' line and rounded to cents, using factor 1.055 for C3 and 1.1 for C5. Example: one C3
        ''' line with puHT 20, quantity 1 and totalTTC 21.11 recomputes to 21.10, so EcartTVA5 is
        ''' about 0.01. Lines with any other code are ignored.
        ''' </summary>
        Public Sub calculLigneEcartTVA()
            Dim total5 As Double = 0
            Dim totalttc5 As Double = 0
            Dim totalarrondi5 As Double = 0
            Dim ecart5 As Double = 0

            Dim total10 As Double = 0
            Dim totalttc10 As Double = 0
            Dim totalarrondi10 As Double = 0
            Dim ecart10 As Double = 0

            Dim totalarrondistr5 As Double = 0
            Dim totalarrondi5str As Double = 0
            Dim totalarrondi10str As Double = 0
            Dim totalarrondistr10 As Double = 0

            ' Reset first so that a second call recomputes instead of building on the earlier
            ' result.
            Me.EcartTVA5 = 0
            Me.EcartTVA10 = 0
            For Each l As Lig In Me.ligs
                Select Case l.codeTVA
                    Case "C3" '5%
                        total5 += l.puHT * l.quantite
                        totalttc5 += l.totalTTC
                        totalarrondistr5 += Math.Round(l.puHT * l.quantite * 1.055, 2, MidpointRounding.AwayFromZero)
                    Case "C5"
                        total10 += l.puHT * l.quantite
                        totalttc10 += l.totalTTC
                        totalarrondi10str += Math.Round(l.puHT * l.quantite * 1.1, 2, MidpointRounding.AwayFromZero)
                End Select
            Next
            ecart5 = totalttc5 - total5
            ecart10 = totalttc10 - total10

            totalarrondi5 = totalarrondistr5 - total5
            totalarrondi10 = totalarrondi10str - total10

            ' Expands to the stored TTC total minus the rounded recomputed sum, because ecart5 and
            ' totalarrondi5 both subtract total5 and it cancels.
            EcartTVA5 = -totalarrondi5 + ecart5
            EcartTVA10 = -totalarrondi10 + ecart10
        End Sub
        ''' <summary>
        ''' Returns the item code of each line in line order, keeping duplicates.
        ''' </summary>
        Public Function getArticles() As Collection
            Dim col As New Collection
            For Each l As Lig In Me.ligs
                col.Add(l.codearticle)
            Next
            Return col
        End Function
    End Structure
    Public Structure Article
        Public codearticle As String
        Public quantite As Double
    End Structure
    ''' <summary>
    ''' Groups tickets under one client code. Only New(pClient) creates Tickets; with the implicit
    ''' parameterless constructor, Add and getArticles throw on the Nothing collection.
    ''' </summary>
    Public Structure TicketsParClient
        Public Client As String
        Public Tickets As Collection
        Public Sub New(ByVal pClient As String)
            Me.Tickets = New Collection
            Me.Client = pClient
        End Sub
        ''' <summary>
        ''' The Ticket is boxed into the collection as a copy of its fields, but that copy still
        ''' points to the same pays and ligs collections.
        ''' </summary>
        Public Sub Add(ByVal ticket As Ticket)
            Me.Tickets.Add(ticket)
        End Sub
        ''' <summary>
        ''' Concatenates each ticket's getArticles result in ticket order, so an item sold on
        ''' several tickets or lines appears once per line.
        ''' </summary>
        Public Function getArticles() As Collection
            Dim col As New Collection
            Dim c As Collection
            Dim stra As String
            For Each t As Ticket In Me.Tickets
                c = t.getArticles()
                For Each stra In c
                    col.Add(stra)
                Next
            Next
            Return col
        End Function
    End Structure
    ''' <summary>
    ''' A class, unlike the surrounding structures, so a Lig read back from a collection is the
    ''' stored object itself and changes made to it stay in the ticket.
    ''' </summary>
    Public Class Lig
        Public codearticle As String
        Public puHT As Double
        Public quantite As Double
        Public codeTVA As String
        Public totalTTC As Double
        Public Nomencalature As Double
        ''' <summary>
        ''' Stays True for lines built elsewhere; transformeTropPercuEnLigne sets it to False on the
        ''' balancing line it adds.
        ''' </summary>
        Public ApplyCostingCode As Boolean = True
    End Class
    Public Structure Pay
        Public typep As String
        Public montant As Double
    End Structure
    ''' <summary>
    ''' Store settings filled by LoadDataBoutique from one row of the store parameter table.
    ''' </summary>
    Public Structure Boutique
        Public numSAP As String
        Public numER As String
        Public clientComptoire As String
        Public compteCheque As String
        Public compteTR As String
        Public compteCB As String
        Public compteEspece As String
        Public itemTP As String
        Public magasinCedant As String
    End Structure
#Region "structureFichierEDI_MENUPRODUIT"
    ''' <summary>
    ''' One product record of the menu file. Every field is a Champ and becomes one output line of
    ''' the form "header;label;flag;value;". A field never assigned has Nothing in all three strings
    ''' and still prints, as "MENU_P12;;;;" for a product whose code is P12.
    ''' </summary>
    Public Structure Produit
        Public prod_nom As Champ
        Public prod_type As Champ
        Public prod_actif As Champ
        Public prod_fab As Champ
        Public prod_etiq_liv As Champ
        Public prod_point As Champ
        Public prod_four As Champ
        Public prod_comment As Champ
        Public prod_code As Champ
        Public prod_prix_vae As Champ
        Public prod_prix_liv As Champ
        Public prod_prix_empl As Champ
        Public prod_nom_abr As Champ
        Public prod_order As Champ
        Public prod_tva_liv As Champ
        Public prod_tva_vae As Champ
        Public prod_tva_vsp As Champ
        Public prod_prix_vsp As Champ
        Public prod_coul As Champ
        Public prod_famille As Champ
        Public prod_sup_in_prod As Champ
        Public prod_code_barre As Champ
        Public prod_poids As Champ

        Public prod_hdeb As Champ
        Public prod_hfin As Champ
        Public prod_date_deb As Champ
        Public prod_date_fin As Champ

        Public prod_prod_sheet_1 As Champ
        Public prod_prod_sheet_2 As Champ
        Public prod_prod_sheet_j As Champ
        Public prod_prod_no_sup As Champ
        Public prod_differe As Champ
        Public prod_mkl As Champ
        Public prod_img As Champ
        ''' <summary>
        ''' Header shared by all lines of the record: "MENU_" followed by the code value, for
        ''' example "MENU_P12", or just "MENU_" while prod_code has no value.
        ''' </summary>
        Public Function getEnTete() As String
            Dim entete As String = "MENU_"
            If prod_code.Value IsNot Nothing Then
                entete &= prod_code.Value
            End If
            Return entete
        End Function
        ''' <summary>
        ''' Writes the fields in this fixed order, one line each, then two extra CRLF so that a
        ''' blank gap separates this record from the next one in the file.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim strRetour As String = ""
            Dim entete As String = getEnTete()
            strRetour &= prod_nom.creerLigne(entete)
            strRetour &= prod_type.creerLigne(entete)
            strRetour &= prod_actif.creerLigne(entete)
            strRetour &= prod_fab.creerLigne(entete)
            strRetour &= prod_etiq_liv.creerLigne(entete)
            strRetour &= prod_point.creerLigne(entete)
            strRetour &= prod_four.creerLigne(entete)
            strRetour &= prod_comment.creerLigne(entete)
            strRetour &= prod_code.creerLigne(entete)
            strRetour &= prod_prix_vae.creerLigne(entete)
            strRetour &= prod_prix_liv.creerLigne(entete)
            strRetour &= prod_prix_empl.creerLigne(entete)
            strRetour &= prod_nom_abr.creerLigne(entete)
            strRetour &= prod_order.creerLigne(entete)
            strRetour &= prod_tva_liv.creerLigne(entete)
            strRetour &= prod_tva_vae.creerLigne(entete)
            strRetour &= prod_tva_vsp.creerLigne(entete)
            strRetour &= prod_coul.creerLigne(entete)
            strRetour &= prod_famille.creerLigne(entete)
            strRetour &= prod_sup_in_prod.creerLigne(entete)
            strRetour &= prod_code_barre.creerLigne(entete)
            strRetour &= prod_poids.creerLigne(entete)
            strRetour &= prod_hdeb.creerLigne(entete)
            strRetour &= prod_hfin.creerLigne(entete)
            strRetour &= prod_date_deb.creerLigne(entete)
            strRetour &= prod_date_fin.creerLigne(entete)
            strRetour &= prod_prod_sheet_1.creerLigne(entete)
            strRetour &= prod_prod_sheet_2.creerLigne(entete)
            strRetour &= prod_prod_sheet_j.creerLigne(entete)
            strRetour &= prod_prod_no_sup.creerLigne(entete)
            strRetour &= prod_differe.creerLigne(entete)
            strRetour &= prod_mkl.creerLigne(entete)
            strRetour &= prod_img.creerLigne(entete)
            strRetour &= vbCrLf
            strRetour &= vbCrLf

            Return strRetour
        End Function
    End Structure

#End Region
#Region "structureFichierEDI_MENUMENU"
    ''' <summary>
    ''' One menu record. It uses the same "MENU_" header and field lines as Produit, followed by one
    ''' line per component held in menu_det.
    ''' </summary>
    Public Structure Menu
        Public menu_nom As Champ
        Public menu_type As Champ
        Public menu_actif As Champ
        Public menu_fab As Champ
        Public menu_etiq_liv As Champ
        Public menu_point As Champ
        Public menu_four As Champ
        Public menu_comment As Champ
        Public menu_code As Champ
        Public menu_prix_vae As Champ
        Public menu_prix_liv As Champ
        Public menu_prix_empl As Champ
        Public menu_nom_abr As Champ
        Public menu_order As Champ
        Public menu_tva_liv As Champ
        Public menu_tva_vae As Champ
        Public menu_tva_vsp As Champ
        Public menu_prix_vsp As Champ
        Public menu_coul As Champ
        Public menu_famille As Champ
        Public menu_sup_in_menu As Champ
        Public menu_code_barre As Champ
        Public menu_poids As Champ

        Public menu_hdeb As Champ
        Public menu_hfin As Champ
        Public menu_date_deb As Champ
        Public menu_date_fin As Champ

        Public menu_prod_sheet_1 As Champ
        Public menu_prod_sheet_2 As Champ
        Public menu_prod_sheet_j As Champ
        Public menu_menu_no_sup As Champ
        Public menu_differe As Champ
        Public menu_mkl As Champ
        Public menu_img As Champ

        ''' <summary>
        ''' Not created by this structure; it must be assigned a Collection before addProduit or
        ''' ToString is called.
        ''' </summary>
        Public menu_det As Collection
        Public Function getEnTete() As String
            Dim entete As String = "MENU_"
            If menu_code.Value IsNot Nothing Then
                entete &= menu_code.Value
            End If
            Return entete
        End Function
        ''' <summary>
        ''' Appends a component field labelled "menu_det_" plus n. Example: n 3, update "Y" and
        ''' valeur "P12" later print "MENU_M1;menu_det_3;Y;P12;" for menu code M1. Any update other
        ''' than "Y" gives flag N.
        ''' </summary>
        Public Sub addProduit(ByVal n As Integer, ByVal update As String, ByVal valeur As String)
            Dim c As Champ = New Champ("menu_det_" & n, update, valeur)
            menu_det.Add(c)
        End Sub
        Public Overrides Function ToString() As String
            Dim strRetour As String = ""
            Dim entete As String = getEnTete()
            strRetour &= menu_nom.creerLigne(entete)
            strRetour &= menu_type.creerLigne(entete)
            strRetour &= menu_actif.creerLigne(entete)
            strRetour &= menu_fab.creerLigne(entete)
            strRetour &= menu_etiq_liv.creerLigne(entete)
            strRetour &= menu_point.creerLigne(entete)
            strRetour &= menu_four.creerLigne(entete)
            strRetour &= menu_comment.creerLigne(entete)
            strRetour &= menu_code.creerLigne(entete)
            strRetour &= menu_prix_vae.creerLigne(entete)
            strRetour &= menu_prix_liv.creerLigne(entete)
            strRetour &= menu_prix_empl.creerLigne(entete)
            strRetour &= menu_nom_abr.creerLigne(entete)
            strRetour &= menu_order.creerLigne(entete)
            strRetour &= menu_tva_liv.creerLigne(entete)
            strRetour &= menu_tva_vae.creerLigne(entete)
            strRetour &= menu_tva_vsp.creerLigne(entete)
            strRetour &= menu_coul.creerLigne(entete)
            strRetour &= menu_famille.creerLigne(entete)
            strRetour &= menu_sup_in_menu.creerLigne(entete)
            strRetour &= menu_code_barre.creerLigne(entete)
            strRetour &= menu_poids.creerLigne(entete)
            strRetour &= menu_hdeb.creerLigne(entete)
            strRetour &= menu_hfin.creerLigne(entete)
            strRetour &= menu_date_deb.creerLigne(entete)
            strRetour &= menu_date_fin.creerLigne(entete)
            strRetour &= menu_prod_sheet_1.creerLigne(entete)
            strRetour &= menu_prod_sheet_2.creerLigne(entete)
            strRetour &= menu_prod_sheet_j.creerLigne(entete)
            strRetour &= menu_menu_no_sup.creerLigne(entete)
            strRetour &= menu_differe.creerLigne(entete)
            strRetour &= menu_mkl.creerLigne(entete)
            strRetour &= menu_img.creerLigne(entete)
            Dim pdt As Champ

            ' Component lines follow the fixed fields, in the order they were added.
            For Each pdt In menu_det
                strRetour &= pdt.creerLigne(entete)
            Next
            strRetour &= vbCrLf
            strRetour &= vbCrLf

            Return strRetour
        End Function
    End Structure
#End Region
#Region "structureFichierEDI_MENUFAMILLE"
    Partial Public Structure Famille
        Public fam_prod_nom As Champ
        Public fam_prod_couleur As Champ
        Public fam_interne As Champ
        Public fam_ordre As Champ
        Public fam_code As Champ

        ''' <summary>
        ''' Builds a family record. init must run before initValues because init replaces every
        ''' Champ with a fresh one whose Value is empty, so the other order would erase the values
        ''' just set. Example: New("Boissons", "RED", "N", "1", "F1") prints first
        ''' "FAML_F1;prod_nom;N;Boissons;".
        ''' </summary>
        Public Sub New(ByVal prod_nom As String, ByVal prod_couleur As String, ByVal interne As String, ByVal ordre As String, _
                       ByVal code As String)
            init()
            initValues(prod_nom, prod_couleur, interne, ordre, code)
        End Sub

        ' Names each field of the family record with its label in the file.
        Private Sub init()
            Me.fam_prod_nom = New Champ("prod_nom")
            Me.fam_prod_couleur = New Champ("prod_couleur")
            Me.fam_interne = New Champ("interne")
            Me.fam_ordre = New Champ("ordre")
            Me.fam_code = New Champ("code")
        End Sub

        Private Sub initValues(ByVal prod_nom As String, ByVal prod_couleur As String, ByVal interne As String, _
                               ByVal ordre As String, ByVal code As String)
            Me.fam_prod_nom.Value = prod_nom
            Me.fam_prod_couleur.Value = prod_couleur
            Me.fam_interne.Value = interne
            Me.fam_ordre.Value = ordre
            Me.fam_code.Value = code
        End Sub
        ''' <summary>
        ''' Header "FAML_" plus the family code, for example "FAML_F1".
        ''' </summary>
        Public Function getEnTete() As String
            Dim entete As String = "FAML_"
            If fam_code.Value IsNot Nothing Then
                entete &= fam_code.Value
            End If
            Return entete
        End Function
        ''' <summary>
        ''' Writes the five field lines in fixed order, then two CRLF as the record separator.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim strRetour As String = ""
            Dim entete As String = getEnTete()
            strRetour &= fam_prod_nom.creerLigne(entete)
            strRetour &= fam_prod_couleur.creerLigne(entete)
            strRetour &= fam_interne.creerLigne(entete)
            strRetour &= fam_ordre.creerLigne(entete)
            strRetour &= fam_code.creerLigne(entete)
            strRetour &= vbCrLf
            strRetour &= vbCrLf
            Return strRetour
        End Function
    End Structure
#End Region
#Region "structureFichierEDI_Fournisseur"
    ''' <summary>
    ''' One supplier record. Unlike the other records it does not use Champ.creerLigne: each field
    ''' becomes "SUPP_code;label;value;" with no update flag and no line break. All fifteen fields
    ''' therefore run together on one text line, which is ended by two CRLF.
    ''' </summary>
    Public Structure Fournisseur
        Public fourprod_nom As Champ
        Public fourprod_addr As Champ
        Public fourprod_addr2 As Champ
        Public fourprod_ville As Champ
        Public fourprod_cp As Champ
        Public fourprod_tel As Champ
        Public fourprod_fax As Champ
        Public fourprod_indicatif As Champ
        Public fourprod_sav As Champ
        Public fourprod_contact1 As Champ
        Public fourprod_contact2 As Champ
        Public fourprod_mail1 As Champ
        Public fourprod_mail2 As Champ
        Public fourprod_remise As Champ
        Public fourprod_apl_reduc_bl As Champ
        ''' <summary>
        ''' Supplier code placed after "SUPP_" on every field; the constructor sets it and writeLine
        ''' replaces it.
        ''' </summary>
        Private codefournisseur As String

        ''' <summary>
        ''' Sets only the code. The Champ fields keep their defaults, with Nothing as label and
        ''' value, which concatenate as empty text, for example "SUPP_F9;;;".
        ''' </summary>
        Public Sub New(ByVal codefourn As String)
            codefournisseur = codefourn
        End Sub
        ''' <summary>
        ''' The parameter shadows the field of the same name; ToString passes the field in.
        ''' </summary>
        Private Function createLine(ByVal champ As Champ, ByVal codefournisseur As String) As String
            Return "SUPP_" & codefournisseur & ";" & champ.libelle_champ & ";" & champ.Value & ";"
        End Function
        ''' <summary>
        ''' Replaces the stored code on this instance for good, then writes the record with it.
        ''' </summary>
        Public Function writeLine(ByVal code_fournisseur As String) As String
            codefournisseur = code_fournisseur
            Return ToString()
        End Function
        Public Overrides Function ToString() As String
            Dim strRetour As String = ""
            strRetour &= createLine(Me.fourprod_nom, Me.codefournisseur)
            strRetour &= createLine(Me.fourprod_addr, Me.codefournisseur)
            strRetour &= createLine(Me.fourprod_addr2, Me.codefournisseur)
            strRetour &= createLine(Me.fourprod_ville, Me.codefournisseur)
            strRetour &= createLine(Me.fourprod_cp, Me.codefournisseur)
            strRetour &= createLine(Me.fourprod_tel, Me.codefournisseur)
            strRetour &= createLine(Me.fourprod_fax, Me.codefournisseur)
            strRetour &= createLine(Me.fourprod_indicatif, Me.codefournisseur)
            strRetour &= createLine(Me.fourprod_sav, Me.codefournisseur)
            strRetour &= createLine(Me.fourprod_contact1, Me.codefournisseur)
            strRetour &= createLine(Me.fourprod_contact2, Me.codefournisseur)
            strRetour &= createLine(Me.fourprod_mail1, Me.codefournisseur)
            strRetour &= createLine(Me.fourprod_mail2, Me.codefournisseur)
            strRetour &= createLine(Me.fourprod_remise, Me.codefournisseur)
            strRetour &= createLine(Me.fourprod_apl_reduc_bl, Me.codefournisseur)
            strRetour &= vbCrLf
            strRetour &= vbCrLf
            Return strRetour
        End Function
    End Structure
#End Region
    ''' <summary>
    ''' Client with collections of contacts and addresses; neither collection is created here.
    ''' </summary>
    Public Structure Client
        Public code As String
        Public nom As String
        Public contacts As Collection
        Public adresses As Collection
    End Structure
    Public Structure Contact
        Public prenom As String
        Public nom As String
        Public telephone As String
        Public email As String
    End Structure

    Public Structure Adresse
        Public type As String
        Public nom As String
        Public ligne1 As String
        Public ligne2 As String
        Public cp As String
        Public ville As String
    End Structure

    ''' <summary>
    ''' One field of an EDI record: its label, an update flag maj that is "Y" or "N", and its value.
    ''' Constructors without an update argument set maj to "N".
    ''' </summary>
    Public Structure Champ
        Public libelle_champ As String
        Public maj As String
        Public Value As String
        'Constructeur
        Public Sub New(ByVal libelle As String)
            Me.libelle_champ = libelle
            Me.maj = "N"
            Me.Value = ""
        End Sub
        Public Sub New(ByVal libelle As String, ByVal valeur As String)
            Me.libelle_champ = libelle
            Me.maj = "N"
            Me.Value = valeur
        End Sub

        ''' <summary>
        ''' Only the exact text "Y" sets the flag; anything else, Nothing included, gives "N".
        ''' </summary>
        Public Sub New(ByVal libelle As String, ByVal update As String, ByVal valeur As String)
            Me.libelle_champ = libelle
            If update = "Y" Then
                Me.maj = "Y"
            Else
                Me.maj = "N"
            End If

            Me.Value = valeur
        End Sub
        Public Sub New(ByVal libelle As String, ByVal update As Boolean, ByVal valeur As String)
            Me.libelle_champ = libelle
            If update Then
                Me.maj = "Y"
            Else
                Me.maj = "N"
            End If
            Me.Value = valeur
        End Sub
        ''' <summary>
        ''' Formats "label;flag;value;" and writes a Nothing part as empty text. For example,
        ''' New("code", "Y", "F1") gives "code;Y;F1;".
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim strRetour As String = ""
            If Me.libelle_champ IsNot Nothing Then
                strRetour &= Me.libelle_champ
            End If
            strRetour &= ";"
            If Me.maj IsNot Nothing Then
                strRetour &= Me.maj
            End If
            strRetour &= ";"
            If Me.Value IsNot Nothing Then
                strRetour &= Me.Value
            End If
            strRetour &= ";"
            Return strRetour
        End Function
        ''' <summary>
        ''' Adds the header in front and a CRLF at the end, for example "FAML_F1;code;Y;F1;"
        ''' followed by a line break.
        ''' </summary>
        Public Function creerLigne(ByVal entete As String) As String
            Dim strRetour As String = ""
            strRetour &= entete
            strRetour &= ";"
            strRetour &= ToString()
            strRetour &= vbCrLf
            Return strRetour
        End Function
    End Structure
#End Region

    ''' <summary>
    ''' Returns True when at least one business partner row has this code once it is trimmed. A
    ''' blank or whitespace code returns False without querying, and a Nothing client throws on
    ''' Trim. Single quotes are doubled so the code stays inside the SQL string literal.
    ''' </summary>
    Public Shared Function VerificationPresenceClient(ByVal ocomp As SAPbobsCOM.Company, ByVal client As String) As Boolean
        Dim rs As SAPbobsCOM.Recordset
        rs = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        If client.Trim <> "" Then
            rs.DoQuery("SELECT CardCode FROM ""OCRD"" WHERE CardCode = '" & client.Trim.Replace("'", "''") & "' --")
            If rs.EoF Then
                Return (False)
            End If
            Return (True)
        End If
        Return (False)
    End Function
    ''' <summary>
    ''' Returns True only when the item exists and its InvntItem column is "Y". An unknown item, any
    ''' other column value or a blank code gives False.
    ''' </summary>
    Public Shared Function VerificationGestionStockArticle(ByVal ocomp As SAPbobsCOM.Company, ByVal article As String) As Boolean
        Dim rs As SAPbobsCOM.Recordset
        rs = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        If article.Trim <> "" Then
            rs.DoQuery("SELECT InvntItem FROM ""OITM"" WHERE ItemCode = '" & article.Trim.Replace("'", "''") & "' --")
            If rs.EoF Then
                Return (False)
            End If
            If rs.Fields.Item("InvntItem").Value.ToString = "Y" Then
                Return (True)
            End If
        End If
        Return (False)
    End Function

    ''' <summary>
    ''' Loads the settings of the EasyRest store whose U_NumBoutiqueER matches and logs the query at
    ''' DEBUG level. The fields are read from the row the Recordset is positioned on after the
    ''' query. When no row matches, it logs at ERR level and throws, so it never returns a Boutique
    ''' without a loaded row.
    ''' </summary>
    Public Shared Function LoadDataBoutique(ByVal ocomp As SAPbobsCOM.Company, boutique As String) As Boutique
        Dim rs As SAPbobsCOM.Recordset
        Dim RetourBoutique As Boutique
        Dim strReq As String
        rs = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        strReq = "SELECT U_NumBoutiqueSAP, U_NumBoutiqueER, U_ClientComptoire, U_CompteCheque, " & _
                        "U_CompteTR, U_CompteCB, U_CompteEspece, U_ItemsTP, U_MagasinCedant " & _
            "FROM ""@IXVINOR_EDI_MAGFSF"" WHERE U_NumBoutiqueER = '" & Replace(boutique, "'", "''") & "' --"
        AddLog("EasyRestTools.LoadDataBoutique(" & boutique & ").ReqSql=" & strReq, IXVINOR_ClassLib.LogTraceType.DEBUG)
        rs.DoQuery(strReq)
        RetourBoutique = New Boutique
        If rs.EoF = False Then
            RetourBoutique.clientComptoire = rs.Fields.Item("U_ClientComptoire").Value.ToString
            RetourBoutique.compteCB = rs.Fields.Item("U_CompteCB").Value.ToString
            RetourBoutique.compteCheque = rs.Fields.Item("U_CompteCheque").Value.ToString
            RetourBoutique.compteTR = rs.Fields.Item("U_CompteTR").Value.ToString
            RetourBoutique.compteEspece = rs.Fields.Item("U_CompteEspece").Value.ToString
            RetourBoutique.numER = rs.Fields.Item("U_NumBoutiqueER").Value.ToString
            RetourBoutique.numSAP = rs.Fields.Item("U_NumBoutiqueSAP").Value.ToString
            RetourBoutique.itemTP = rs.Fields.Item("U_ItemsTP").Value.ToString
            RetourBoutique.magasinCedant = rs.Fields.Item("U_MagasinCedant").Value.ToString
        Else
            AddLog("EasyRestTools.LoadDataBoutique(" & boutique & ").ReqSql=>EOF", IXVINOR_ClassLib.LogTraceType.ERR)
            Throw (New Exception("Impossible de charger le paramétrage de la boutique EasyRest '" & boutique & "'"))
        End If
        Return RetourBoutique
    End Function

    ''' <summary>
    ''' Reads ManBtchNum for the item through GetSelect, with the code passed through
    ''' Objets.StrClean. Returns True only when the result is exactly "Y". Unlike the other lookups,
    ''' it takes no Company argument.
    ''' </summary>
    Public Shared Function isBatchNumberItem(ByVal itemcode As String) As Boolean
        Dim str As String
        str = "SELECT ManBtchNum FROM OITM WHERE ItemCode = '" & Objets.StrClean(itemcode, False) & "' --"
        If IXVINOR_SBOClass.SBOTools.GetSelect(str) = "Y" Then
            Return True
        End If
        Return False
    End Function

End Class
