/*
 * Plain data holder for one visit record, tying a VisitorID to a VisitTime and a Cards count;
 * every property stores its value unchecked.
 */
namespace 访客管理系统
{
    using System;

    public class VisitTimes
    {
        //自动编号
        int autoid;
        public int AutoID
        {
            get { return autoid; }
            set { autoid = value; }
        }
        int visitorid;
        public int VisitorID
        {
            get { return visitorid; }
            set { visitorid = value; }
        }
        /// <summary>
        /// Holds DateTime.MinValue until assigned, since the struct field has no initializer.
        /// </summary>
        System.DateTime visittime;
        public System.DateTime VisitTime
        {
            get { return visittime; }
            set { visittime = value; }
        }
        int cards;
        public int Cards
        {
            get { return cards; }
            set { cards = value; }
        }

    }

}
