/*
 * Holds a chit's header fields as raw text, which the XML reader sets to an empty string when an
 * element is absent.
 */
namespace evlalio
{
  using System;
  [Serializable()]
  public class ChitHeader
  {
    public ChitHeader() { }

    public string ReferenceNumber { get; set; }
    public string MemberNumber { get; set; }
    public string MemberName { get; set; }
    public string Covers { get; set; }
    public string ChitNumber { get; set; }
    public string EventDate { get; set; }
    public string EventName { get; set; }
  }
}
