/*
 * Carries one enum member's numeric value, label and name for a pick list, and can derive an image
 * path from that name.
 */
using System;

namespace Fenvalix.Common
{
    public class EnumLabelBinder
    {
        public long IntValue { get; set; }
        public string Desc { get; set; }
        public string Name { get; set; }
        public string Image { get; set; }

        public EnumLabelBinder()
        {
        }

        public EnumLabelBinder(long value, string desc, string name)
        {
            this.IntValue = value;
            this.Desc = desc;
            this.Name = name;
            this.Image = "";
        }

        public void FillFlagImage()
        {
            string folder = "\\Resources\\";
            // A member named aanone, in any letter case, maps to the blank image instead of one
            // named after it.
            if (this.Name.ToLower() == "aanone")
            {
                this.Image = folder + "blank@32px.png";
                return;
            }
            this.Image = folder + this.Name.ToLower() + "@32px.png";
        }
    }
}
