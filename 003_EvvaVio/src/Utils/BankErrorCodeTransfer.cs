namespace EvvaVio.Utils
{
    /// <summary>
    /// Turns a bank's or payment hub's error code into the station's Response.
    /// </summary>
    public static class BankErrorCodeTransfer
    {
        public static Response Resolve(string code, string bank)
        {
            return Response.GetBankResponse(code, bank);
        }
    }
}
