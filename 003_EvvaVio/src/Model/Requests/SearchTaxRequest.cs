/*
 * A tax search request made of a SearchTaxType and the searched value.
 */
using EvvaVio.Enums;

namespace EvvaVio.Model.Requests
{
    public class SearchTaxRequest
    {
        public SearchTaxType Type { get; set; }

        public string Value { get; set; }
    }
}
