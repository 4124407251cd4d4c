using Microsoft.CSharp.RuntimeBinder;
using Newtonsoft.Json;

namespace VALLENEX
{
    public partial class ServiceEINVVNPT
    {
        /// <summary>
        /// Numbering starts at 1, so a default or unset value of 0 matches no member.
        /// </summary>
        private enum EInvFunc
        {
            ImportAndPublishInv = 1,
            cancelInv,
            listInvByCusFkey,
            getInvViewFkeyNoPay,
            CrossCheckData,
            ComCodeCheckData,
            GetMCCQThueByFkeys,
            UpdateCus,
            /// <summary>
            /// The implicit members above run 2 through 8, so UpdateCus is 8 and UpdateInvoice 9.
            /// </summary>
            UpdateInvoice,
            /// <summary>
            /// Pinned at 10, which the implicit count also reaches, so adding a member above it
            /// would give two members the value 10.
            /// </summary>
            AdjustInvoiceAction = 10
        }

        /// <summary>
        /// TT78 takes the value 2 implicitly, and 0 names no version here either.
        /// </summary>
        private enum EinvVersion
        {
            TT32 = 1,
            TT78
        }
    }
}
