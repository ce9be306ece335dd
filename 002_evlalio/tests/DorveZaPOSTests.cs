/*
 * Checks DorveZaPOS.ReadXml on three inputs. A document whose root is not DorveZaPOS yields no
 * chits. A DorveZaPOS document fills absent header and detail fields with empty strings. Malformed
 * XML throws XmlException and leaves the chits already read in place.
 */
namespace evlalio.Tests
{
  using System.Xml;
  using Xunit;

  public class DorveZaPOSTests
  {
    [Fact]
    public void ReadXmlTakesOnlyItsOwnRootAndFillsMissingFieldsWithEmptyText()
    {
      DorveZaPOS other = new DorveZaPOS();
      other.ReadXml("<Other><Chits><Chit /></Chits></Other>");
      Assert.Empty(other.Chits);

      DorveZaPOS pos = new DorveZaPOS();
      pos.ReadXml("<DorveZaPOS><Chits><Chit><ChitHeader><ReferenceNumber>R</ReferenceNumber></ChitHeader>" +
                  "<ChitDetails><ChitDetail><Qty>2</Qty></ChitDetail></ChitDetails></Chit></Chits></DorveZaPOS>");
      Assert.Equal("R", pos.Chits[0].ChitHeader.ReferenceNumber);
      Assert.Equal("", pos.Chits[0].ChitHeader.MemberName);
      Assert.Equal("2", pos.Chits[0].ChitDetails[0].Qty);
      Assert.Equal("", pos.Chits[0].ChitDetails[0].SalesItem);

      Assert.Throws<XmlException>(() => pos.ReadXml("<DorveZaPOS><Chits>"));
      Assert.Single(pos.Chits);
    }
  }
}
