/*
 * Holds one chit line item as raw text; quantity and price stay unparsed strings exactly as read.
 */
namespace evlalio
{
  using System;

  [Serializable()]
  public class ChitDetail
  {
    public ChitDetail() {}

    public string SalesItem { get; set; }
    public string Qty { get; set; }
    public string Price { get; set; }
    public string ItemID { get; set; }
    public string TransactionCode { get; set; }
  }
}
