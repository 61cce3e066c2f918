/*
 * Carries a news item's id, title, body and date as plain virtual auto-properties, with no
 * validation, no defaults beyond the type defaults and no links to other entities.
 */
using System;
using System.Data.Objects.DataClasses;

namespace POCO_Entities
{
    public  class News
    {
        #region Primitive Properties

        public virtual long NewsId
        {
            get;
            set;
        }

        public virtual string Title
        {
            get;
            set;
        }

        public virtual string Body
        {
            get;
            set;
        }

        public virtual System.DateTime Date
        {
            get;
            set;
        }

        #endregion

    }

}
