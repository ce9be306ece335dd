/*
 * Groups one chit's header with its detail lines; both start non-null, so readers can fill them
 * directly.
 */
namespace evlalio
{
  using System;
  using System.Collections.Generic;

  [Serializable()]
  public class ChitClass
  {
    public ChitClass()
    { 
      ChitDetails = new List<ChitDetail>();
      ChitHeader = new ChitHeader();
    }

    public ChitHeader ChitHeader { get; set; }
    public List<ChitDetail> ChitDetails { get; set; }
  }
}
