Public Enum EnumSendMail
    'Inviato correttamente o in caricamento
    InviataCorrettamente
    EmailDestinatarioMancante
    'Messaggio senza indirizzo del mittente
    EmailMittenteMancante
    'Impostazioni dell'account di spedizione mancanti
    ServerSMTPMancante
    PortaSMTPErrataOMancante
    UserAndPasswordSMTPMancanti
    'Server non raggiungibile o account SMTP non valido
    InvioNonAvvenuto
    DatiOK
End Enum
