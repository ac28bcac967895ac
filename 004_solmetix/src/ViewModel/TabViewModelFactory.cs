/*
 * Maps UITemplate ids to tab view model types and builds a fresh instance on request by
 * reflection. AddTemplate registers a type and refuses to replace an existing id unless bUpdate is
 * true; CreateTabModel and the indexer look up the id and invoke the type's public parameterless
 * constructor.
 */
using System;
using System.Collections.Generic;
using System.Reflection;

namespace solmetix.ViewModel
{
    public class TabViewModelFactory
    {
        Dictionary<UITemplate, Type> _tabTemplates = new Dictionary<UITemplate, Type>();

        public Dictionary<UITemplate, Type> TabTemplates => _tabTemplates;

        public bool AddTemplate<T>(UITemplate id, bool bUpdate = false) where T : ITabBase
        {
            if (_tabTemplates.ContainsKey(id))
            {
                if (bUpdate)
                { 
                    _tabTemplates[id] = typeof(T);
                }
                else
                { 
                    return false;
                }
            }
            else
            { 
                _tabTemplates[id] = typeof(T);
            }
            return true;
        }

        /// <summary>
        /// Returns null for an unregistered id or when the type has no public parameterless
        /// constructor; each call, including through the indexer, creates a new object.
        /// </summary>
        public ITabBase CreateTabModel(UITemplate templateId)
        {
            if (_tabTemplates.ContainsKey(templateId))
            {
                ConstructorInfo constructor = _tabTemplates[templateId].GetConstructor(Type.EmptyTypes);

                if (constructor == null)
                    return null;

                return (ITabBase)constructor.Invoke(new object[] { });
            }

            return null;
        }

        public ITabBase this[UITemplate id]
        {
            get { return CreateTabModel(id); }
        }
    }
}
