// Stand-in for the host's data container Bean (the host application is not part of this
// project). Values are stored by key; a missing key reads as "", false, 0, DateTime.MinValue or
// an empty Bean; Copy is deep for nested beans.
using System;
using System.Collections.Generic;

namespace DRADEVIO.bt.psda.Core.DataContainer.BeanDefine
{
    public class Bean
    {
        private readonly Dictionary<string, object> m_Values = new Dictionary<string, object>();

        public void SetValue(string sKey, object value)
        {
            m_Values[sKey] = value;
        }

        public string GetValueAsString(string sKey)
        {
            object value;
            if (!m_Values.TryGetValue(sKey, out value) || value == null)
            {
                return "";
            }
            return Convert.ToString(value);
        }

        public bool GetValueAsBoolean(string sKey)
        {
            object value;
            if (!m_Values.TryGetValue(sKey, out value) || value == null)
            {
                return false;
            }
            if (value is string)
            {
                bool bValue;
                return bool.TryParse((string)value, out bValue) && bValue;
            }
            return Convert.ToBoolean(value);
        }

        public int GetValueAsInteger(string sKey)
        {
            object value;
            if (!m_Values.TryGetValue(sKey, out value) || value == null)
            {
                return 0;
            }
            if (value is string)
            {
                int iValue;
                return int.TryParse((string)value, out iValue) ? iValue : 0;
            }
            return Convert.ToInt32(value);
        }

        public DateTime GetValueAsDateTime(string sKey)
        {
            object value;
            if (!m_Values.TryGetValue(sKey, out value) || value == null)
            {
                return DateTime.MinValue;
            }
            if (value is string)
            {
                DateTime dtValue;
                return DateTime.TryParse((string)value, out dtValue) ? dtValue : DateTime.MinValue;
            }
            return Convert.ToDateTime(value);
        }

        /// <summary>
        /// A missing nested bean is created and stored, so values set on the result stay in this
        /// bean.
        /// </summary>
        public Bean GetValueAsBean(string sKey)
        {
            object value;
            if (m_Values.TryGetValue(sKey, out value) && value is Bean)
            {
                return (Bean)value;
            }
            Bean bean = new Bean();
            m_Values[sKey] = bean;
            return bean;
        }

        public Bean Copy()
        {
            Bean copy = new Bean();
            foreach (KeyValuePair<string, object> pair in m_Values)
            {
                Bean nested = pair.Value as Bean;
                copy.m_Values[pair.Key] = (nested != null) ? nested.Copy() : pair.Value;
            }
            return copy;
        }
    }
}
