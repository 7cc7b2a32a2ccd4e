''' <summary>
''' Indici delle descrizioni (Descrizioni.xml) usate da Configura e DefinizioneCampo. Un membro
''' che DefinizioneCampo usa con lo stesso significato ha il numero di quella descrizione; gli
''' altri partono da 900, nell'ordine in cui Configura li usa.
''' </summary>
Public Enum GenericheDescrizione
    Configura_archivio = 900
    Denominazione_collezione = 901
    Nome_completo_descrizione = 902
    Foto = 903
    Mostra_Colonna_ID = 904
    Campi = 51
    Immagine_sfondo = 905
    Nuova_immagine = 906
    In_seguito_alle_modifiche_apportate = 907
    Vuoi_salvare_ora = 908
    DomandaChiusura = 909
    Nome = 52
    Caratteristiche = 26
    Testo = 27
    Numero = 56
    Data = 21
    Tabella = 910
    Combo = 39
    ComboDropDown = 28
    Check = 29
    File = 760
    Link = 911
    Libri_Selezione_OpenLibrary = 912
    Tipo = 25
    Definire_il_nome_del_Campo = 103
    Vuoi_eliminare_il_campo = 913
    Scegli_immagine = 914
    File_non_presente_ = 915
    Definire_Nome_Catalogo = 916
    Nome_non_ammesso = 917
    Catalogo = 918
    gia_creato = 919
    Sono_state_effettuate_modifiche_struttura = 920
    Effettuare_Backup_Archivio_collegato = 921
    Modifiche_apportate_soluzione_affidabile = 922
    CHIUDI_CARTELLA_DB = 923
    Questo_eliminera_archivio = 924
    Eliminare_catalogo_ = 925
    Operazione_implica_completa_cancellazione = 926
    Sicuro_eliminare_archivio = 927
End Enum
