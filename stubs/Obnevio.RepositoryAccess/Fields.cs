// Stand-in for the repository server's SDK: fields, templates and field values.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using Obnevio.RepositoryAccess.Common;
using Obnevio.RepositoryAccess.Data;

namespace Obnevio.RepositoryAccess
{
    public interface IFieldInfo
    {
        int Id { get; }
        string Name { get; }
    }

    public interface ITemplateInfo
    {
        int Id { get; }
        string Name { get; }
    }

    /// <summary>The items of a list field.</summary>
    public class FieldItemList : List<string>
    {
        internal FieldItemList(IEnumerable<string> items) : base(items) { }
    }

    public class FieldInfo : Field, IFieldInfo
    {
        internal FieldInfo(FieldRecord record, Session session) : base(record, session)
        {
        }

        public int Id { get { return Record.Id; } }
        public string Name { get { return Record.Name; } }
        public FieldType FieldType { get { return Record.Type; } }
        public int Length { get { return Record.Length; } }
        public FieldFormat Format { get { return Record.Format; } }
        public string FormatPattern { get { return Record.FormatPattern; } }
        public string Currency { get { return Record.Currency; } }
        public string Constraint { get { return Record.Constraint; } }
        public string ConstraintError { get { return Record.ConstraintError; } }
        public bool IsRequired { get { return Record.IsRequired; } }
        public bool IsMultiValue { get { return Record.IsMultiValue; } }
        public bool IsIndexed { get { return Record.IsIndexed; } }
        public object DefaultValue { get { return Record.DefaultValue == null ? null : Record.Parse(Record.DefaultValue); } }

        public int ContainingTemplateCount
        {
            get { return Session.Store.Templates.Count(t => t.Fields.Contains(Record)); }
        }

        public FieldRights GetEffectiveRights()
        {
            return FieldRights.Read;
        }

    }

    public class FieldInfoReader : ObnevioObjectReader<IFieldInfo>
    {
        internal FieldInfoReader(IEnumerable<IFieldInfo> items) : base(items) { }
    }

    /// <summary>A field definition; FieldInfo gives its properties.</summary>
    public abstract class Field : ObnevioObject
    {
        internal readonly FieldRecord Record;

        internal Field(FieldRecord record, Session session) : base(session)
        {
            Record = record;
        }

        /// <summary>The items of a list field.</summary>
        public FieldItemList GetItemList()
        {
            return new FieldItemList(Record.Items);
        }

        public static FieldInfo GetInfo(string name, Session session)
        {
            FieldRecord field = session.Store.FieldByName(name);
            if (field == null)
                throw new ObjectNotFoundException("Field " + name + " was not found.");
            return new FieldInfo(field, session);
        }

        public static FieldInfo GetInfo(int id, Session session)
        {
            FieldRecord field = session.Store.Fields.FirstOrDefault(f => f.Id == id);
            if (field == null)
                throw new ObjectNotFoundException("Field " + id + " was not found.");
            return new FieldInfo(field, session);
        }

        public static FieldInfoReader EnumAll(Session session)
        {
            return new FieldInfoReader(session.Store.Fields.OrderBy(f => f.Name, StringComparer.OrdinalIgnoreCase).Select(f => (IFieldInfo)new FieldInfo(f, session)));
        }

        public static List<PropResponse> GetExtendedProperties(List<PropValue> props, Session session)
        {
            return PropResponse.For(session.Store.Fields.Select(f => f.Name), props);
        }
    }

    public class TemplateInfo : ObnevioObject, ITemplateInfo
    {
        internal readonly TemplateRecord Record;
        private readonly List<FieldInfo> m_fields;

        internal TemplateInfo(TemplateRecord record, Session session) : base(session)
        {
            Record = record;
            m_fields = record.Fields.Select(f => new FieldInfo(f, session)).ToList();
        }

        public int Id { get { return Record.Id; } }
        public string Name { get { return Record.Name; } }
        public int FieldCount { get { return m_fields.Count; } }
        public FieldInfo[] Fields { get { return m_fields.ToArray(); } }

        public LfColor? Color
        {
            get { return string.IsNullOrEmpty(Record.Color) ? (LfColor?)null : LfColor.Parse(Record.Color); }
        }

        public bool ContainsField(string name)
        {
            return PositionOfField(name) >= 0;
        }

        /// <summary>The 0-based position of the field in the template, -1 when it is not there.</summary>
        public int PositionOfField(string name)
        {
            return Record.Fields.FindIndex(f => string.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>The id of the field group the field belongs to (0: none).</summary>
        public int GetFieldGroupId(string name)
        {
            int pos = PositionOfField(name);
            return pos < 0 ? 0 : Record.GroupIds[pos];
        }

        /// <summary>The group id of the field at the 0-based position (0: none).</summary>
        public int GetFieldGroupId(int position)
        {
            return position >= 0 && position < Record.GroupIds.Count ? Record.GroupIds[position] : 0;
        }

        public string GetFieldGroupNameById(int groupId)
        {
            string name;
            return Record.GroupNames.TryGetValue(groupId, out name) ? name : "";
        }

        public bool HasFormLogicRules()
        {
            return false;
        }

        /// <summary>Dynamic field rules: the templates here have none.</summary>
        public IEnumerable<FormLogicRuleInfo> GetFormLogicRules()
        {
            return new FormLogicRuleInfo[0];
        }
    }

    public class TemplateInfoReader : ObnevioObjectReader<ITemplateInfo>
    {
        internal TemplateInfoReader(IEnumerable<ITemplateInfo> items) : base(items) { }
    }

    public static class Template
    {
        public static TemplateInfo GetInfo(string name, Session session)
        {
            return GetInfo(name, true, session);
        }

        public static TemplateInfo GetInfo(string name, bool withFields, Session session)
        {
            TemplateRecord t = session.Store.TemplateByName(name);
            if (t == null)
                throw new ObjectNotFoundException("Template " + name + " was not found.");
            return new TemplateInfo(t, session);
        }

        public static TemplateInfo GetInfo(int id, Session session)
        {
            return GetInfo(id, true, session);
        }

        public static TemplateInfo GetInfo(int id, bool withFields, Session session)
        {
            TemplateRecord t = session.Store.Templates.FirstOrDefault(x => x.Id == id);
            if (t == null)
                throw new ObjectNotFoundException("Template " + id + " was not found.");
            return new TemplateInfo(t, session);
        }

        public static TemplateInfoReader EnumAll(Session session)
        {
            return new TemplateInfoReader(session.Store.Templates.OrderBy(t => t.Name, StringComparer.OrdinalIgnoreCase).Select(t => (ITemplateInfo)new TemplateInfo(t, session)));
        }

        public static List<PropResponse> GetExtendedProperties(List<PropValue> props, Session session)
        {
            return PropResponse.For(session.Store.Templates.Select(t => t.Name), props);
        }
    }

    /// <summary>
    /// The field values of an entry: template fields first (in template order), then supplemental fields.
    /// A value is the value itself, or an object[] for a multi-value field.
    /// </summary>
    public class FieldValueCollection : IEnumerable<KeyValuePair<string, object>>
    {
        private readonly List<KeyValuePair<string, object>> m_values = new List<KeyValuePair<string, object>>();
        private readonly TemplateRecord m_template;
        private readonly EntryRecord m_entry;

        /// <summary>An empty collection, to be filled through the indexer.</summary>
        public FieldValueCollection()
        {
        }

        internal FieldValueCollection(EntryRecord entry, Session session)
        {
            m_entry = entry;
            m_template = session.Store.TemplateByName(entry.TemplateName);
            IEnumerable<string> names = (m_template == null ? new string[0] : m_template.Fields.Select(f => f.Name))
                .Concat(entry.FieldValues.Keys.Where(k => m_template == null || !m_template.Fields.Any(f => string.Equals(f.Name, k, StringComparison.OrdinalIgnoreCase))));
            foreach (string name in names)
            {
                List<object> values;
                if (!entry.FieldValues.TryGetValue(name, out values) || values.Count == 0)
                    continue;
                FieldRecord field = session.Store.FieldByName(name);
                object value = field != null && field.IsMultiValue ? (object)values.ToArray() : values[0];
                m_values.Add(new KeyValuePair<string, object>(field != null ? field.Name : name, value));
            }
        }

        public int Count { get { return m_values.Count; } }

        public object this[string name]
        {
            get
            {
                object v;
                return TryGetValue(name, out v) ? v : null;
            }
            set
            {
                int index = m_values.FindIndex(kv => string.Equals(kv.Key, name, StringComparison.OrdinalIgnoreCase));
                if (index >= 0)
                    m_values[index] = new KeyValuePair<string, object>(m_values[index].Key, value);
                else
                    m_values.Add(new KeyValuePair<string, object>(name, value));
            }
        }

        public bool ContainsField(string name)
        {
            return m_values.Any(kv => string.Equals(kv.Key, name, StringComparison.OrdinalIgnoreCase));
        }

        public bool TryGetValue(string name, out object value)
        {
            foreach (KeyValuePair<string, object> kv in m_values)
            {
                if (string.Equals(kv.Key, name, StringComparison.OrdinalIgnoreCase))
                {
                    value = kv.Value;
                    return true;
                }
            }
            value = null;
            return false;
        }

        /// <summary>The field's position in the entry's template (0-based); supplemental fields come after.</summary>
        public int PositionOfField(string name, out bool isSupplemental)
        {
            int pos = m_template == null ? -1 : m_template.Fields.FindIndex(f => string.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase));
            isSupplemental = pos < 0;
            if (pos >= 0)
                return pos;
            int index = m_values.FindIndex(kv => string.Equals(kv.Key, name, StringComparison.OrdinalIgnoreCase));
            return index < 0 ? -1 : (m_template == null ? 0 : m_template.Fields.Count) + index;
        }

        /// <summary>The group id of the template field at the position (0 when none).</summary>
        public int GetFieldGroupId(int position)
        {
            return m_template != null && position >= 0 && position < m_template.GroupIds.Count ? m_template.GroupIds[position] : 0;
        }

        /// <summary>The rows (1-based) of a multi-value field that hold a value.</summary>
        public List<int> GetFieldRowNumbers(string name)
        {
            object value;
            if (!TryGetValue(name, out value) || value == null)
                return new List<int>();
            return Enumerable.Range(1, value is object[] ? ((object[])value).Length : 1).ToList();
        }

        public IEnumerator<KeyValuePair<string, object>> GetEnumerator() { return m_values.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return m_values.GetEnumerator(); }
    }

    /// <summary>A dynamic field rule (lists filled from an external table).</summary>
    public class FormLogicRuleInfo
    {
        internal FormLogicRuleInfo() { }

        public int FieldId { get; internal set; }
        public int BoundTable { get; internal set; }
        public string BoundColumn { get; internal set; }
        public string SortColumn { get; internal set; }
        public SortDirection SortDirection { get; internal set; }
        public bool IsSimple { get { return true; } }
        public ICollection<int> ParentFields { get { return new int[0]; } }

        public IEnumerable<int> GetRelatedFields(FormLogicRuleRelationship relationship)
        {
            return ParentFields;
        }

        public LfDataReader GetDataReader(FieldValueCollection fieldData)
        {
            return new LfDataReader(new string[] { BoundColumn }, new List<object[]>());
        }

        public LfDataReader GetDataReader(FieldValueCollection fieldData, ref int parameterCount)
        {
            return GetDataReader(fieldData);
        }
    }

    /// <summary>A property asked for in an extended-properties request.</summary>
    public class PropValue
    {
        public string Name { get; set; }
        public string Namespace { get; set; }
        public string Value { get; set; }
    }

    public class PropStat
    {
        public string Status { get; internal set; }
        public List<PropValue> Props { get; internal set; }
    }

    /// <summary>The extended properties of one object (Href: its escaped name).</summary>
    public class PropResponse
    {
        public string Href { get; internal set; }
        public List<PropStat> PropStat { get; internal set; }

        /// <summary>The asked properties for each name; the objects here carry no extended properties, so
        /// each answer is "404 Not Found" with empty values.</summary>
        internal static List<PropResponse> For(IEnumerable<string> names, List<PropValue> props)
        {
            return names.Select(n => new PropResponse
            {
                Href = Uri.EscapeDataString(n),
                PropStat = new List<PropStat>
                {
                    new PropStat
                    {
                        Status = "HTTP/1.1 404 Not Found",
                        Props = (props ?? new List<PropValue>()).Select(p => new PropValue { Name = p.Name, Namespace = p.Namespace, Value = null }).ToList(),
                    }
                },
            }).ToList();
        }
    }
}
