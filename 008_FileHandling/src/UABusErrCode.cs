namespace FileHandling
{
    public enum UABusErrCode : uint
    {
        LoginFirst = 0x15000002, // Login non ancora eseguito
        WrongLogin = 0x15000001, // Credenziali di autorizzazione accesso errate
        LoginBusy = 0x1500000E, // Dispositivo già in uso da un'azione software
        LoginLocked = 0x1500000F, // Dispositivo già in uso da un'utenza di servizio
        LogoutFirst = 0x1500000D
    }
}
