/*
 * Holds one node of a tree of locations and sites, with a parent link, a path, a short name, a
 * type tag and a child list. Two helpers sort the direct children by type. Grandchildren are never
 * scanned, and Root or Nothing children fall into neither list.
 */
using System;
using System.Collections.Generic;

namespace com.PrineRex.Utilities
{
    public class LocationNode
    {
        public enum NodeType { Location=0, EmptyLocation=1, Site=2, Nothing=3, Root=4}

        public LocationNode Parent;
        public string Path = "";

        public string Shortname = "";
        public NodeType Type = NodeType.Nothing;

        public List<LocationNode> ChildNodes = new List<LocationNode>();

        public List<LocationNode> GetSubSites()
        {
            List<LocationNode> lst = new List<LocationNode>();
            if (this.ChildNodes != null)
            {
                foreach (LocationNode ln in this.ChildNodes)
                {
                    if (ln.Type == LocationNode.NodeType.Site)
                    {
                        lst.Add(ln);
                    }
                }
            }
            return lst;
        }

        public List<LocationNode> GetSubLocations()
        {
            List<LocationNode> lst = new List<LocationNode>();
            if (this.ChildNodes != null)
            {
                foreach (LocationNode ln in this.ChildNodes)
                {
                    // EmptyLocation and Location both count as locations. A null ChildNodes gives
                    // an empty list, not null.
                    if (ln.Type == LocationNode.NodeType.EmptyLocation || ln.Type == LocationNode.NodeType.Location )
                    {
                        lst.Add(ln);
                    }
                }
            }
            return lst;
        }
    }
}
