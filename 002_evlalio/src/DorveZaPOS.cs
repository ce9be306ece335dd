/*
 * Parses a DorveZaPOS XML string into chits, each with a header and detail lines, and appends them
 * as tab-separated text to Output.log in the current directory. ReadXml walks root, Chits, Chit,
 * then ChitHeader and ChitDetails by exact element name, and ReadNodeValue pulls each field so
 * absent elements become empty strings. Chits is shared state: ReadXml only appends to it and
 * LogProcessOutput writes whatever it holds, so the log covers every chit read since construction.
 */
namespace evlalio
{
  using System;
  using System.Xml;
  using System.Collections.Generic;
  using System.IO;

  [Serializable()]
  public class DorveZaPOS
  {
    public DorveZaPOS()
    {
      Chits = new List<ChitClass>();
    }

    public List<ChitClass> Chits { get; set; }

    /// <summary>
    /// Runs fieldName as an XPath relative to node and returns the first match's InnerText, which
    /// joins all descendant text; with no match it returns an empty string, e.g. a ChitDetail
    /// without a Price child gives "".
    /// </summary>
    public string ReadNodeValue(XmlNode node, string fieldName)
    {
      string value = "";
      XmlNode xnode = node.SelectSingleNode(fieldName);
      if (xnode != null)
      {
        value = xnode.InnerText;
      }
      return value;
    }

    /// <summary>
    /// Returns the named attribute's text, or an empty string when the node has no such attribute.
    /// </summary>
    public string ReadAttributeValue(XmlNode node, string attribute)
    {
      string value = "";
      XmlAttribute xa = node.Attributes[attribute];
      if(xa != null)
      {
        value = xa.InnerText;
      }
      return value;
    }

    /// <summary>
    /// Opens Output.log in append mode, so earlier output stays; each chit writes a header line,
    /// one line per detail and a blank line, and a final blank line ends the batch. ItemID is read
    /// but not written here.
    /// </summary>
    public void LogProcessOutput() 
    {
      string logFile = "";
      logFile = String.Format(@"{0}\Output.log", Environment.CurrentDirectory);
      using (StreamWriter sw = new StreamWriter(logFile, true))
      {
        foreach (ChitClass c in this.Chits)
        {

          sw.WriteLine(DateTime.Now + "\t" + 
                       c.ChitHeader.ReferenceNumber + "\t" +
                       c.ChitHeader.MemberNumber + "\t" +
                       c.ChitHeader.ChitNumber + "\t" +
                       c.ChitHeader.Covers + "\t" +
                       c.ChitHeader.MemberName + "\t" +
                       c.ChitHeader.EventDate + "\t" +
                       c.ChitHeader.EventName);
          foreach (ChitDetail d in c.ChitDetails)
          {
            sw.WriteLine(DateTime.Now + "\t" + 
                         d.SalesItem + "\t" +
                         d.Qty + "\t" +
                         d.Price + "\t" +
                         d.TransactionCode);
          }
          sw.WriteLine("");
        }
        sw.WriteLine("");
      }
    }

    public void LogChitDataFailure()
    {
      string logFile = "";
      logFile = String.Format(@"{0}\Output.log", Environment.CurrentDirectory);
      using (StreamWriter sw = new StreamWriter(logFile, true))
      {
        sw.WriteLine("************ " + DateTime.Now + " Incomplete Chit Data ************************");
        sw.WriteLine("");
      }
    }


    /// <summary>
    /// LoadXml throws on malformed input before Chits is touched. At every level, elements with
    /// other names and text or comment nodes are skipped.
    /// </summary>
    public void ReadXml(string inXML)
    {
      XmlDocument doc = new XmlDocument();
      doc.LoadXml(inXML);
      // Only a root element named DorveZaPOS is read; any other root leaves Chits unchanged.
      XmlNode root = doc.SelectSingleNode("DorveZaPOS");
      if (root != null)
      {
        XmlNodeList childNodes = root.ChildNodes;
        foreach (XmlNode nd in childNodes)
        {
          if (nd.Name == "Chits")
          {
            XmlNodeList chitNodes = nd.ChildNodes;
            foreach (XmlNode cn in chitNodes)
            {
              if (cn.Name == "Chit")
              {
                // A Chit with no ChitHeader element is still added, with its header fields left
                // null rather than empty.
                ChitClass c = new ChitClass();
                XmlNodeList chitNLs = cn.ChildNodes;
                foreach (XmlNode cnl in chitNLs)
                {
                  // If a Chit holds several ChitHeader elements, each one overwrites the fields
                  // set by the one before.
                  if (cnl.Name == "ChitHeader")
                  {
                    c.ChitHeader.ReferenceNumber = this.ReadNodeValue(cnl, "ReferenceNumber");
                    c.ChitHeader.MemberNumber = this.ReadNodeValue(cnl, "MemberNumber");
                    c.ChitHeader.MemberName = this.ReadNodeValue(cnl, "MemberName");
                    c.ChitHeader.Covers = this.ReadNodeValue(cnl, "Covers");
                    c.ChitHeader.ChitNumber = this.ReadNodeValue(cnl, "ChitNumber");
                    c.ChitHeader.EventName = this.ReadNodeValue(cnl, "EventName");
                    c.ChitHeader.EventDate = this.ReadNodeValue(cnl, "EventDate");
                  }
                  else if (cnl.Name == "ChitDetails")
                  {
                    XmlNodeList ChitDetailsNLs = cnl.ChildNodes;
                    foreach(XmlNode cdnl in ChitDetailsNLs)
                    {
                      if(cdnl.Name == "ChitDetail")
                      {
                        ChitDetail cd = new ChitDetail();
                        cd.SalesItem = this.ReadNodeValue(cdnl, "SalesItem");
                        cd.Qty = this.ReadNodeValue(cdnl, "Qty");
                        cd.Price = this.ReadNodeValue(cdnl, "Price");
                        cd.ItemID = this.ReadNodeValue(cdnl, "ItemID");
                        cd.TransactionCode = this.ReadNodeValue(cdnl, "TransactionCode");
                        c.ChitDetails.Add(cd);
                      }
                    }
                  }
                } 
                this.Chits.Add(c);
              }
            }
          }
        }
      }
    }
  }
}
