/*
 * Bundles one place format's code and name with the list of info type links that belong to it.
 */
namespace Fenvalix.Models;



using System.Collections.Generic;


public class PlaceTypeLinksModel
{
    public long PlaceFormatCode { get; set; }
    public string PlaceFormatName { get; set; }
    public List<PLACEFORMATINFOTYPELINK> PlaceTypeLinks { get; set; }
}
