/*
 * Turns a tree of filter rules on site or event properties into a SQL query that selects the
 * matching site or event IDs. DeserializePropertyFiltersEx builds the tree from nested
 * dictionaries. ToSQL opens the SELECT and calls the recursive _ToSQL, which walks rules and
 * nested groups, adds one LEFT JOIN per distinct property and asks FilterToWhereClause for each
 * rule's condition. The join text, WHERE text, alias counter and alias map are shared across the
 * whole recursion, so a property used in several groups is joined once. Site availability rules
 * are kept out of the query and left in AvailabilityFilter, which is only filled once ToSQL has
 * run.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Runtime.Serialization;
using System.Text;

namespace PQView.Core.Data
{
  /// <summary>
  /// A class to help create the SQL to filter site properties
  /// </summary>
  [Serializable]
  [DataContract(Name = "PropertyFilters", Namespace = "")]
  public class PropertyFilters
  {
    public enum Operator
    {
      equal, not_equal,
      @in, not_in,
      less, less_or_equal, greater, greater_or_equal, between, not_between,
      begins_with, not_begins_with, contains, not_contains, ends_with, not_ends_with,
      is_empty, is_not_empty, is_null, is_not_null
    }

    /// <summary>
    /// Joins this level's rules and groups: "or" (case and outer spaces ignored) gives OR, and any
    /// other value gives AND. It must be set on any group that has rules or groups, as _ToSQL reads
    /// it without a null check.
    /// </summary>
    [DataMember(Name = "condition")]
    public string Condition;

    /// <summary>
    /// Nested groups, each turned into its own parenthesised clause; null entries are skipped.
    /// </summary>
    [DataMember(Name = "ruleGroups")]
    public Collection<PropertyFilters> Groups;

    [DataMember(Name = "rules")]
    public Collection<PropertyFilter> Filters;

    /// <summary>
    /// Raw text of the time range, read through WhenStart and WhenEnd; it plays no part in the SQL
    /// built here.
    /// </summary>
    [DataMember(Name = "whenStart")]
    public string WhenStartString;

    [DataMember(Name = "whenEnd")]
    public string WhenEndString;

    /// <summary>
    /// Columns stored directly on the site and event tables, keyed by lowercase table name; rules
    /// on these names compare against the base row joined as V0 instead of a property subquery.
    /// </summary>
    private static Dictionary<string, System.Collections.Generic.IEnumerable<string>> propertyTableFields;

    public DateTime? WhenStart
    {
      get
      {
        return ParseDate(this.WhenStartString);
      }
    }

    public DateTime? WhenEnd
    {
      get
      {
        return ParseDate(this.WhenEndString);
      }
    }

    /// <summary>
    /// Tries the full date-time format first, then date only, both with the invariant culture; any
    /// other text, including null or a time without seconds, gives null.
    /// </summary>
    public static DateTime? ParseDate(string s)
    {
      DateTime dt;

      if(DateTime.TryParseExact(s, "yyyy-MM-dd HH:mm:ss",
        System.Globalization.CultureInfo.InvariantCulture,
        System.Globalization.DateTimeStyles.None, out dt))
        return dt;

      if(DateTime.TryParseExact(s, "yyyy-MM-dd",
        System.Globalization.CultureInfo.InvariantCulture,
        System.Globalization.DateTimeStyles.None, out dt))
        return dt;

      return null;
    }

    /// <summary>
    /// One rule: Property names a table column, a property or "availability"; Operator is an
    /// Operator name; Value2 is only read by between and not_between.
    /// </summary>
    [Serializable]
    [DataContract(Name = "PropertyFilter", Namespace = "")]
    public class PropertyFilter
    {
      [DataMember(Name = "id")]
      public string Property;

      [DataMember(Name = "operator")]
      public string Operator;

      [DataMember(Name = "value1")]
      public string Value1;

      [DataMember(Name = "value2")]
      public string Value2;
    }

    /// <summary>
    /// Starts with empty collections so DeserializePropertyFiltersEx can add to them; DataContract
    /// deserialization does not run constructors, so the SQL builders still test both collections
    /// for null.
    /// </summary>
    public PropertyFilters()
    {
      this.Groups = new Collection<PropertyFilters>();
      this.Filters = new Collection<PropertyFilter>();
    }

    static PropertyFilters()
    {
      propertyTableFields = new Dictionary<string, System.Collections.Generic.IEnumerable<string>>();
      propertyTableFields["site"] = new string[] { "name", "description", "rank", "parentid", "uctoffset", "dst", "connectiontypeid", "nominalbasev", "nominalfundfreq" };
      propertyTableFields["event"] = new string[] { "basev", "fundfreq", "cyclenumber", "systemeventid" };
    }

    /// <summary>
    /// Returns SELECT DISTINCT V.SiteID or V.EventID from the matching PropertyValue table, then
    /// the joins and a WHERE built by _ToSQL, or an empty string when no clause results. For
    /// example, one rule "Region equal North" on sites yields a join aliased V1 and WHERE
    /// ((V1.valueText = 'North')). AvailabilityFilter is updated as a side effect.
    /// </summary>
    public string ToSQL(string propertyTable)
    {
      // Only "event" (any case, outer spaces ignored) selects the event tables; every other name
      // falls back to sites.
      string table = propertyTable.ToLower().Trim() == "event" ? "Event" : "Site";

      if((this.Groups == null || this.Groups.Where(x => x != null).Count() == 0) &&
        (this.Filters == null || this.Filters.Where(x => x != null).Count() == 0))
        return "";

      StringBuilder join = new StringBuilder();
      StringBuilder where = new StringBuilder();
      StringBuilder ret = new StringBuilder();
      // Maps lowercase property names to their join alias, plus a "!site" or "!event" marker once
      // the base table is joined; one map serves all recursion levels.
      Dictionary<string, int> alias = new Dictionary<string, int>();
      // Last alias number handed out; V0 is kept for the base table, so properties get V1, V2 and
      // so on.
      int joinAlias = 0;

      ret.Append("SELECT DISTINCT V." + table + "ID \r\n");
      ret.Append("FROM " + table + "PropertyValue V \r\n");

      _ToSQL(this, table, ref joinAlias, join, where, alias);

      // Both end up empty when every rule failed to give a clause or was an availability rule,
      // which adds no join.
      if (join.Length == 0 || where.Length == 0)
        return "";

      ret.Append(join.ToString());
      ret.Append("WHERE\r\n");
      ret.Append(where.ToString());

      return ret.ToString();
    }

    /// <summary>
    /// Assigned by _ToSQL only when a site availability rule yields a clause, so it keeps the last
    /// such clause, written against alias 0 with the rule's property as column, e.g.
    /// (V0.availability &gt;= 95).
    /// </summary>
    private string _availabliltyFilter = "";

    public string AvailabilityFilter
    {
      get { return _availabliltyFilter; }
    }

    /// <summary>
    /// Appends one parenthesised clause for a group, joining its rules and then its subgroups with
    /// the group's operand, and adds any joins the rules need. Returns how many rule clauses were
    /// written, nested groups included, so the caller can drop a group that wrote nothing.
    /// </summary>
    private int _ToSQL(PropertyFilters filters, string table, ref int joinAliasID, StringBuilder join, StringBuilder where, Dictionary<string, int> joinAlias)
    {
      int propertiesWhereClauses = 0;

      // A null or empty group returns before Condition is read, so a group deserialized without a
      // condition is skipped without error.
      if ((filters == null) ||
        (filters.Groups == null || filters.Groups.Where(x => x != null).Count() == 0) &&
        (filters.Filters == null || filters.Filters.Where(x => x != null).Count() == 0))
        return 0;

      // The lowercase name goes into the join text and the propertyTableFields lookup; ToSQL
      // passes "Site" or "Event".
      table = table.ToLower();

      string operand = "";
      if(filters.Condition.ToLower().Trim() == "or")
        operand = "OR";
      else
        operand = "AND"; //We will use AND in anything else


      bool first = true;
      where.Append("(");

      if (filters.Filters != null)
      {
        if (filters.Filters.Where(x => x != null).Count() > 0)
        {
          //filters
          foreach (var filter in filters.Filters.Where(x => x != null))
          {
            // On the site table an availability rule adds no join and no WHERE text; its clause
            // goes to AvailabilityFilter instead.
            if(table == "site" && filter.Property.ToLower() == "availability")
            {
              StringBuilder a_where = new StringBuilder();

              if (FilterToWhereClause(filter, 0, a_where))
                _availabliltyFilter = a_where.ToString();
              continue;
            }

            // The operand is taken back when the rule gives no clause.
            int mark = where.Length;
            bool wasFirst = first;
            if (first)
            { 
              first = false;
            }
            else
              where.Append(" "+ operand +"\r\n ");

            // The lowercased, trimmed name keys columns and aliases, so "Region" and " region"
            // share one join, while the subquery matches p.name against the first spelling seen.
            string propertyName = filter.Property.ToLower().Trim();
            int index;
            
            // Table columns all use alias 0; the base table is joined only on first use, tracked
            // by the "!"-prefixed key, which keeps it apart from property-name keys.
            if (propertyTableFields.ContainsKey(table) && propertyTableFields[table].Contains(propertyName))
            { 
              index = 0;

              if(!joinAlias.ContainsKey("!"+table))
              {
                joinAlias["!" + table] = 0;
                join.Append("LEFT JOIN \r\n" + table + " V0 ON V." + table + "ID = V0.ID \r\n");
              }
            }
            else if(joinAlias.ContainsKey(propertyName))
              index = joinAlias[propertyName];
            else
            {
              // A new property takes the next alias and joins a subquery of its value rows, with
              // quotes doubled in the name literal. E.g. the first such property Region on sites
              // gives LEFT JOIN (SELECT V.*, P.name FROM siteProperty P, sitePropertyValue V WHERE
              // V.sitePropertyID = p.id AND p.name='Region') V1 ON V1.siteID = V.siteID.
              index = ++joinAliasID;
              joinAlias[propertyName] = index;

              join.Append("LEFT JOIN \r\n");
              join.Append("(SELECT ");
              join.Append("V.*, P.name FROM " + table + "Property P, " + table + "PropertyValue V WHERE V." + table + "PropertyID = p.id AND p.name='" + filter.Property.Replace("'", "''") + "'");
              join.Append(") V" + joinAliasID.ToString() + "  \r\n");
              join.Append("ON V" + joinAliasID.ToString() + "." + table + "ID = V." + table + "ID\r\n");
            }

            // False means an unknown operator or one that cannot apply to this column type; the
            // join text added above is kept.
            bool ret = FilterToWhereClause(filter, index, where);

            if (ret)
            {
              propertiesWhereClauses++;
            }
            else
            {
              where.Length = mark;
              // Restoring first keeps the next rule from starting with an operand when every
              // earlier rule was dropped.
              first = wasFirst;
            }
          }
        }
      }

      if (filters.Groups != null)
      {
        if (filters.Groups.Where(x => x != null).Count() > 0)
        {
          //recursive calls
          foreach (var grp in filters.Groups.Where(x => x != null))
          {
            int mark = where.Length;
            bool wasFirst = first;
            if (first)
            {
              first = false;
            }
            else
              where.Append(" " + operand + "\r\n ");

            // The same join, where, alias map and counter are passed down, so nested rules reuse
            // aliases from anywhere in the tree.
            int groupClauses = _ToSQL(grp, table, ref joinAliasID, join, where, joinAlias);
            propertiesWhereClauses += groupClauses;
            // A group that gives no clause takes its operand back.
            if (groupClauses == 0)
            {
              where.Length = mark;
              first = wasFirst;
            }
          }
        }
      }

      if(where.Length > 0)
      {
        // When nothing was written, only the opening parenthesis remains and is removed, leaving
        // where as it was; e.g. a group whose only rule has an unknown operator leaves no text.
        if(propertiesWhereClauses == 0 && where[where.Length - 1] == '(')
          where.Length--;
        else
          where.Append(") \r\n");
      }

      return propertiesWhereClauses;
    }

    /// <summary>
    /// Appends one parenthesised condition and returns true, or appends nothing and returns false.
    /// It picks a template per operator and fills it with string.Format: {0} alias, {1} and {3}
    /// quote-doubled text values, {2} and {4} invariant numbers, {5} text column, {6} number
    /// column.
    /// </summary>
    protected static bool FilterToWhereClause(PropertyFilter f, int currentAliasID, StringBuilder where)
    {
      bool d1, d2;
      bool stringSql = false;
      double v1 = 0;
      double v2 = 0;
      bool numbers = false, strings = false;
      
      string value1 = f.Value1 ?? "";
      string value2 = f.Value2 ?? "";

      // Commas count as decimal points, so "1,5" parses as 1.5; a failed parse leaves the number
      // at 0.
      d1 = double.TryParse(value1.Replace(",", "."), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out v1);
      d2 = double.TryParse(value2.Replace(",", "."), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out v2);
      
      string valueTextIndex;
      string valueNumberIndex;

      // Alias 0 means a base table column, used for both the text and number slots: name and
      // description compare as text, and every other column as a number with both values treated
      // as parsed.
      if (currentAliasID == 0)
      {
        valueTextIndex = f.Property;
        valueNumberIndex = f.Property;        
        
        if(f.Property.ToLower() == "name" || f.Property.ToLower() == "description")
          strings = true;
        else
        {
          numbers = true;
          d1 = true;
          d2 = true;
        }
      }
      else
      {
        // Property value rows have both a text and a number column; neither flag is set, so a
        // comparison may test either.
        valueTextIndex = "valueText";
        valueNumberIndex = "valueNumber";
      }

      Operator op;

      // Names are matched ignoring case; an unrecognised name gives no clause.
      if (!Enum.TryParse<Operator>(f.Operator, true, out op))
        return false;

      string query;

      switch (op)
      {
        // Comparison operators only set the symbol here; the full template is built after the
        // switch.
        case Operator.equal:
          query = "=";
          stringSql = true; 
          break;
        case Operator.not_equal:
          query = "<>";
          stringSql = true;
          break;
        case Operator.less:
          query = "<";
          stringSql = true;
          break;
        case Operator.less_or_equal:
          query = "<=";
          stringSql = true;
          break;
        case Operator.greater:
          query = ">";
          stringSql = true;
          break;
        case Operator.greater_or_equal:
          query = ">=";
          stringSql = true;
          break;
        case Operator.@in:
        case Operator.not_in:
          query = (op == Operator.not_in ? "NOT " : "") + "IN";
          stringSql = false;
            {
              // Items are split on commas and semicolons, so a comma cannot act as a decimal point
              // here. Every item goes into a quoted text list, and items that parse as numbers
              // also into a number list; for alias 2 and "a;3" the clause is V2.valueNumber IN (3)
              // OR V2.valueText IN ('a','3').
              var inValues = value1.Split(new char[] { ',', ';' });

              string inValues1 = "", inValues2 = "";

              if(inValues != null && inValues.Length > 0)
              {
                foreach(var v in inValues)
                {
                  // Braces are doubled, as the list becomes part of the format string below.
                  inValues2 += (inValues2 == "" ? "'" : ",'") + v.Replace("'", "''").Replace("{", "{{").Replace("}", "}}") + "'";

                  if(double.TryParse(v.Replace(",", "."), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out v1))
                    inValues1 += (inValues1 == "" ? "" : ",") + v1.ToString("G", System.Globalization.CultureInfo.InvariantCulture);
                }
            
                // The number test is left out for text columns and the text test for numeric
                // columns; if neither list applies the query stays empty and the rule is dropped.
                query = 
                  ((!strings && inValues1.Length > 0) ? "V{0}.{6} " + query + " (" + inValues1 + ")" : "") + 
                  ((!numbers && !strings && inValues1.Length > 0 && inValues2.Length > 0) ? " OR " : "") +
                  ((!numbers && inValues2.Length > 0) ? "V{0}.{5} " + query + " (" + inValues2 + ")" : "");
              }
              else
                query = "";
            }
          break;
        case Operator.between:
        case Operator.not_between:
          query = (op == Operator.not_between ? "NOT " : "") + "BETWEEN";
          stringSql = false;
          // Numbers are used when both values parse on a non-text column: values 1 and 5 on a
          // property give V1.valueNumber BETWEEN 1 AND 5, while 1 and x give V1.valueText BETWEEN
          // '1' AND 'x'.
          if (!strings & d1 & d2)
            query = "V{0}.{6} " + query + " {2} AND {4}";
          else if (!numbers)
            query = "V{0}.{5} " + query + " '{1}' AND '{3}'";
          else
            query = "";
          break;
        case Operator.begins_with:
          // Pattern operators apply only to text; numeric columns give no clause. The value goes
          // into the LIKE pattern as given, with quotes doubled.
          if (numbers)
            query = "";
          else
            query = "V{0}.{5} LIKE '{1}%'";
          stringSql = false;
          break;
        case Operator.not_begins_with:
          if (numbers)
            query = "";
          else
            query = "V{0}.{5} NOT LIKE '{1}%'";
          stringSql = false;
          break;
        case Operator.contains:
          if (numbers)
            query = "";
          else
            query = "V{0}.{5} LIKE '%{1}%'";
          stringSql = false;
          break;
        case Operator.not_contains:
          if (numbers)
            query = "";
          else
            query = "V{0}.{5} NOT LIKE '%{1}%'";
          stringSql = false;
          break;
        case Operator.ends_with:
          if (numbers)
            query = "";
          else
            query = "V{0}.{5} LIKE '%{1}'";
          stringSql = false;
          break;
        case Operator.not_ends_with:
          if (numbers)
            query = "";
          else
            query = "V{0}.{5} NOT LIKE '%{1}'";
          stringSql = false;
          break;
        case Operator.is_empty:
          // Empty-string tests apply only to text slots, so numeric columns give no clause.
          if (numbers)
            query = "";
          else
            query = "V{0}.{5} = ''";
          break;
        case Operator.is_not_empty:
          if(numbers)
            query = "";
          else
            query = "V{0}.{5} <> ''";
          break;
        case Operator.is_null:
          // Null tests join the text and number slots with OR: a property gives V1.valueText IS
          // NULL OR V1.valueNumber IS NULL, name gives only the text test, and a numeric column
          // only the number test.
          if(numbers)
            query = "";
          else
            query = "V{0}.{5} IS NULL";
          
          query += query == "" ? "" : " OR ";

          if (strings)
            query += "";
          else
            query += "V{0}.{6} IS NULL";
          break;
        case Operator.is_not_null:
          if (numbers)
            query = "";
          else
            query = "V{0}.{5} IS NOT NULL";

          query += query == "" ? "" : " OR ";

          if (strings)
            query += "";
          else
            query += "V{0}.{6} IS NOT NULL";
          break;
        default:
          query = "";
          break;
      }

      if (query == "")
        return false;

      // A value that parses as a number is compared as a number; for equal and not_equal on
      // properties it is also compared as text, with OR. E.g. alias 1, equal, 5 gives V1.valueText
      // = '5' OR V1.valueNumber = 5; less, 5 gives only V1.valueNumber < 5; a text value compares
      // only as text.
      if (stringSql)
      {
        if(!numbers && !strings && d1 && op != Operator.equal && op != Operator.not_equal)
          numbers = true;
          
        query = 
          (!numbers ? "V{0}.{5} " + query + " '{1}'" : "") +
          ((!numbers && !strings && d1) ? " OR " : "") +
          (!strings && d1 ? "V{0}.{6} " + query + " {2}" : "");
      }

      where.Append("(");
      where.Append(string.Format(query, currentAliasID, value1.Replace("'", "''"),
        v1.ToString("G", System.Globalization.CultureInfo.InvariantCulture), value2.Replace("'", "''"),
        v2.ToString("G", System.Globalization.CultureInfo.InvariantCulture),
        valueTextIndex, valueNumberIndex));

      where.Append(")");

      return true;
    }

    /// <summary>
    /// Builds a filter tree from nested Dictionary&lt;string, object&gt; and object[] values,
    /// recursing into ruleGroups. Input that is not a dictionary or lacks "condition" gives an
    /// empty group with a null Condition, which _ToSQL skips.
    /// </summary>
    public static PropertyFilters DeserializePropertyFiltersEx(object o)
    {
      object outValue = "";
      var dict = (o as Dictionary<string, object>);

      PropertyFilters fGroup = new PropertyFilters();
      
      if (dict != null && dict.TryGetValue("condition", out outValue))
      {
        fGroup.Condition = outValue.ToString();

        {
          object val = null;
          // Dates stay as text; WhenStart and WhenEnd parse them on demand.
          if (dict.TryGetValue("whenStart", out val) )
            fGroup.WhenStartString = val?.ToString();
          if (dict.TryGetValue("whenEnd", out val) )
            fGroup.WhenEndString = val?.ToString();
        }

        if (dict.TryGetValue("rules", out outValue))
        {
          var rules = outValue as object[];

          if (rules != null)
          {
            foreach (var rule in rules)
            {
              // A rule needs id, operator and value1, and a missing one skips it; any exception
              // while reading it, such as from a null value, drops just that rule.
              try
              {
                var r = rule as Dictionary<string, object>;

                if (r != null)
                {
                  PropertyFilter f = new PropertyFilter();

                  if (r.TryGetValue("id", out outValue))
                    f.Property = outValue.ToString();
                  else
                    continue;

                  if (r.TryGetValue("operator", out outValue))
                    f.Operator = outValue.ToString();
                  else
                    continue;

                  if (r.TryGetValue("value1", out outValue))
                    f.Value1 = outValue.ToString();
                  else
                    continue;

                  if (r.TryGetValue("value2", out outValue))
                  {
                    if(outValue != null)
                      f.Value2 = outValue.ToString();
                  }
                  else
                  {
                    // value2 may be missing for all operators except between and not_between,
                    // whose rules are dropped without it.
                    if (f.Operator.ToLower().Contains("between"))
                      continue;
                  }

                  fGroup.Filters.Add(f);
                }
              }
              catch
              {
              }
            }
          }
        }

        if (dict.TryGetValue("ruleGroups", out outValue))
        {
          var groups = outValue as object[];

          if (groups != null)
          {
            foreach (var group in groups)
            {
              // Entries that are not dictionaries are ignored.
              if(group is Dictionary<string, object>)
              {
                fGroup.Groups.Add(DeserializePropertyFiltersEx(group));
              }
            }
          }
        }
      }

      return fGroup;
    }
    
  }
}
