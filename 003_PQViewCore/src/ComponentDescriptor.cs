/*
 * Plain records that describe a registered component: its source assembly, names, author and
 * license text. The derived class adds ranking, icon, tab and group for components with a user
 * interface. ComponentManager fills these records while scanning assemblies and hands out copies
 * made by Clone, so callers do not change the registered entries.
 */
using PQView.Core.Interfaces;
using System;
using System.Drawing;

namespace PQView.Core
{
    public class ComponentDescriptor
    {
        public string Name;
        public string DisplayName;
        public string Assembly;
        public string Author;
        public string LicenseDetails;
        public Type Type;
        public string FullClassName;
        public bool RequiresLicese;


        public ComponentDescriptor()
        {
        }
        public ComponentDescriptor(Type tp)
        {
            Type = tp;
        }
        /// <summary>
        /// This is a shallow copy: the string fields and the Type reference are shared between the
        /// original and the copy.
        /// </summary>
        public virtual ComponentDescriptor Clone()
        {

            return new ComponentDescriptor()
            {
                Assembly = this.Assembly,
                Author = this.Author,
                DisplayName = this.DisplayName,
                FullClassName = this.FullClassName,
                LicenseDetails=this.LicenseDetails,
                Name = this.Name,
                Type = this.Type,
                RequiresLicese = this.RequiresLicese,
            };
        }
        public override string ToString()
        {
            // Falls back to a fixed label when no class name was set.
            return (FullClassName ?? "[PQViewComponentDescriptor]");
        }

    }

    public class UIComponentDescriptor: ComponentDescriptor
    {
        public int Rank;
        public Bitmap Icon;
        public string ComponentTab;
        public string ComponentGroup;

      

        /// <summary>
        /// Copies the UI fields as well. The Icon bitmap is cloned, so disposing or editing the
        /// copy's image leaves the registered one untouched.
        /// </summary>
        public override ComponentDescriptor Clone()
        {
            UIComponentDescriptor d = new UIComponentDescriptor();
            d.Assembly = this.Assembly;
            d.Author = this.Author;
            d.ComponentTab=this.ComponentTab;
            d.ComponentGroup=this.ComponentGroup;
            d.DisplayName = this.DisplayName;
            d.FullClassName = this.FullClassName;
            if (Icon != null)
            { d.Icon = (Bitmap)Icon.Clone(); }
            d.LicenseDetails = this.LicenseDetails;

            d.Name = this.Name;
            d.Rank = Rank; 



            d.Type = this.Type;
            return d;
        }
    }
}
