/*
 * Loads physical-quantity and unit definitions from an XML file into an in-memory dictionary, then
 * converts numeric values between each quantity's default unit and its selected unit or a named
 * unit. The constructor does all parsing once. Every conversion method looks up the quantity first
 * and then the unit, using QuantityInformation and UnitInformation. A linear relation links the
 * units: a default-unit value equals the unit value times Slope plus Offset. Results are clamped
 * to a unit's Min and Max. Failures are logged and give NaN, or leave the input unchanged, instead
 * of throwing.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Xml;

using NLog;

namespace EvreRen.PhysicalQuantity
{
  using static NLog.LogManager;

  public class Manager
  {
    // Create NLog logger
    private static readonly Logger Logger = GetCurrentClassLogger();

    /// <summary>
    /// Assigned only when a definition file exists; it stays null on the fallback path and is read
    /// only inside the constructor.
    /// </summary>
    private XmlDocument xmlPhysicalQuantitiesDocument;
    /// <summary>
    /// Keyed by each quantity's XML element name; every lookup and conversion method reads from
    /// this dictionary.
    /// </summary>
    private IDictionary<string, QuantityInfo> quantitiesDictionary;

    public struct QuantityInfo
    {
      public string Identifier;
      public string Fullname;
      public string Shortname;
      public string Label;
      /// <summary>
      /// Default and Selected hold unit identifiers, meaning keys into Units, and are not display
      /// names.
      /// </summary>
      public string Default;
      public string Selected;
      /// <summary>
      /// Keyed by the unit's XML element name, with the default case-sensitive comparer, although
      /// the conversions compare Default and Selected case-insensitively.
      /// </summary>
      public IDictionary<string, UnitInfo> Units;
    }

    public struct UnitInfo
    {
      public string Identifier;
      public string Name;
      public string EU;
      public double Min;
      public double Max;
      public int Decimals;
      /// <summary>
      /// Offset and Slope map this unit to the quantity's default unit as default = value * Slope +
      /// Offset; with Slope 2 and Offset 10, a value of 5 becomes 20, and 20 maps back to (20 - 10)
      /// / 2 = 5.
      /// </summary>
      public double Offset;
      public double Slope;
    }

    /// <summary>
    /// A null or whitespace filename tries the built-in absolute path and then a file of the same
    /// name in the working directory.
    /// </summary>
    public Manager(string filename)
    {
      quantitiesDictionary = new Dictionary<string, QuantityInfo>();
      if (String.IsNullOrWhiteSpace(filename))
      {
        filename = @"C:\CYVAVEX\bin\EvreRen.PhysicalQuantities.xml";
        if (false == File.Exists(filename))
          filename = @".\EvreRen.PhysicalQuantities.xml";
      }

      if (false == File.Exists(filename))
      {
        Logger.Info("Quantity definition file not available, creating unknown quantity definition");

        // Without a file, a single "Unknown" quantity with one identity unit (Slope 1, Offset 0,
        // two decimals) is registered, so conversions on it pass values through unchanged.
        QuantityInfo quantityInfo;
        quantityInfo.Identifier = "Unknown";
        quantityInfo.Fullname = "Unknown";
        quantityInfo.Shortname = "";
        quantityInfo.Label = "";
        quantityInfo.Default = "Unknown";
        quantityInfo.Selected = "Unknown";
        quantityInfo.Units = new Dictionary<string, UnitInfo>();

        UnitInfo unitInfo;
	      unitInfo.Identifier = "Unknown";
	      unitInfo.Name = "Unknown";
	      unitInfo.EU = "";
	      // These bounds span nearly the whole double range, so clamping has practically no effect
	      // for the fallback unit.
	      unitInfo.Min = -1.7e+308;
	      unitInfo.Max = 1.7e+308;
	      unitInfo.Decimals = 2;
	      unitInfo.Offset = 0;
	      unitInfo.Slope = 1;
        quantityInfo.Units.Add(unitInfo.Identifier, unitInfo);

        quantitiesDictionary.Add(quantityInfo.Identifier, quantityInfo);

        return;
      }

      Logger.Info("Using quantity definition file '" + filename + "'");

      xmlPhysicalQuantitiesDocument = new XmlDocument();
      xmlPhysicalQuantitiesDocument.Load(filename);

      // A fixed en-US culture makes '.' the decimal separator whatever the machine's regional
      // settings are.
      CultureInfo culture = new CultureInfo("en-US");

      foreach (XmlNode xmlQuantityNode in xmlPhysicalQuantitiesDocument.SelectSingleNode("/Root").ChildNodes)
      {
        // XML comment nodes have the name "#comment" and carry no attributes, so they are skipped
        // before any attribute access.
        if ("#comment" == xmlQuantityNode.Name.ToLower())
          continue;

        try
        {
	        QuantityInfo quantityInfo;
	        quantityInfo.Identifier = xmlQuantityNode.Name;
	        // A missing attribute makes Attributes[...] return null, and .Value then throws, so
	        // the whole quantity is dropped by the catch below.
	        quantityInfo.Fullname = xmlQuantityNode.Attributes["Fullname"].Value;
	        quantityInfo.Shortname = xmlQuantityNode.Attributes["Shortname"].Value;
	        quantityInfo.Label = xmlQuantityNode.Attributes["Label"].Value;
	        quantityInfo.Default = xmlQuantityNode.Attributes["Default"].Value;
	        quantityInfo.Selected = xmlQuantityNode.Attributes["Selected"].Value;
	        quantityInfo.Units = new Dictionary<string, UnitInfo>();

          foreach (XmlNode xmlUnitNode in xmlQuantityNode.ChildNodes)
          {
            if ("#comment" == xmlUnitNode.Name.ToLower())
              continue;

            try
            {
              UnitInfo unitInfo;
              unitInfo.Identifier = xmlUnitNode.Name;
              unitInfo.Name = xmlUnitNode.Attributes["Name"].Value;
              unitInfo.EU = xmlUnitNode.Attributes["MeasurementUnit"].Value;

              // The checks short-circuit in order, and a missing or unparsable value, or a Min not
              // below Max, rejects only this unit; the exception text is never logged.
              if (
                  (false == double.TryParse(xmlUnitNode.Attributes["Min"].Value, NumberStyles.Float, culture, out unitInfo.Min))
                || (false == double.TryParse(xmlUnitNode.Attributes["Max"].Value, NumberStyles.Float, culture, out unitInfo.Max))
                || (false == int.TryParse(xmlUnitNode.Attributes["Decimals"].Value, NumberStyles.Integer, culture, out unitInfo.Decimals))
                || (false == double.TryParse(xmlUnitNode.Attributes["Offset"].Value, NumberStyles.Float, culture, out unitInfo.Offset))
                || (false == double.TryParse(xmlUnitNode.Attributes["Slope"].Value, NumberStyles.Float, culture, out unitInfo.Slope))
                || (unitInfo.Min >= unitInfo.Max)
                 )
                throw new InvalidDataException("Invalid Offset or Slope.");

              // A duplicate unit name makes Add throw, so only the first unit with that name is
              // kept.
              quantityInfo.Units.Add(unitInfo.Identifier, unitInfo);
            }
            catch
            {
              Logger.Error("Error parsing unit '" + xmlUnitNode.Name + "' for quantity '" + xmlQuantityNode.Name + "'");
            }
          }

	        // The quantity is added even if every unit failed, leaving it with an empty Units
	        // dictionary; a duplicate quantity name throws here and is logged.
	        quantitiesDictionary.Add(quantityInfo.Identifier, quantityInfo);
        }
        catch
        {
          Logger.Error("Error parsing quantity '" + xmlQuantityNode.Name + "'");
        }
      }
    }

    public ICollection<string> Quantities()
    {
      return quantitiesDictionary.Keys;
    }

    /// <summary>
    /// An unknown quantity is logged and returns a default struct whose strings and Units are null.
    /// </summary>
    public QuantityInfo QuantityInformation(string quantity)
    {
      if (quantitiesDictionary.ContainsKey(quantity))
        return quantitiesDictionary[quantity];

      Logger.Error("Error quantity information, quantity '" + quantity + "' not available");
      return new QuantityInfo();
    }

    public UnitInfo UnitInformation(string quantity, string unit)
    {
      IDictionary<string, UnitInfo> unitsDictionary = QuantityInformation(quantity).Units;
      // The null check covers the default struct returned for an unknown quantity, so that case
      // falls through to a default UnitInfo with zero Slope and bounds.
      if ((null != unitsDictionary) && unitsDictionary.ContainsKey(unit))
        return unitsDictionary[unit];

      Logger.Error("Error unit information, unit '" + unit + "' not available");
      return new UnitInfo();
    }

    /// <summary>
    /// Converts a selected-unit value into the default unit and clamps it to the default unit's
    /// range; with Slope 2, Offset 10 and input 5 the result is 20 before clamping.
    /// </summary>
    public double DefaultFromSelected(string quantity, double value)
    {
      double calculatedValue = Double.NaN;
      try
      {
        QuantityInfo quantityInfo = QuantityInformation(quantity);
        UnitInfo defaultUnit = UnitInformation(quantity, quantityInfo.Default);
        if (String.Compare(quantityInfo.Selected, defaultUnit.Identifier, true) == 0)
          calculatedValue = LimitDouble(value, defaultUnit.Min, defaultUnit.Max);
        else
        {
          UnitInfo selectedUnit = UnitInformation(quantity, quantityInfo.Selected);
          calculatedValue = LimitDouble(value * selectedUnit.Slope + selectedUnit.Offset, defaultUnit.Min, defaultUnit.Max);
        }
      }
      catch
      {
        Logger.Error("Error calculating value for quantity '" + quantity + "'");
      }
      return calculatedValue;
    }

    public double[] DefaultToSelected(string quantity, double[] value)
    {
      // Pre-filling with NaN means that an exception part way through leaves earlier results in
      // place and NaN in the rest.
      double[] calculatedValue = new double[value.Length];
      for (int index = 0; index < calculatedValue.Length; index++)
        calculatedValue[index] = Double.NaN;

      try
      {
        QuantityInfo quantityInfo = QuantityInformation(quantity);
        UnitInfo selectedUnit = UnitInformation(quantity, quantityInfo.Selected);
        // When the selected unit is the default one, values are only clamped; otherwise each value
        // is inverted as (value - Offset) / Slope and clamped to the selected unit's range.
        if (string.Compare(quantityInfo.Default, selectedUnit.Identifier, StringComparison.OrdinalIgnoreCase) == 0)
          for (int index = 0; index < calculatedValue.Length; index++)
            calculatedValue[index] = LimitDouble(value[index], selectedUnit.Min, selectedUnit.Max);
        else
          for (int index = 0; index < calculatedValue.Length; index++)
            calculatedValue[index] = LimitDouble((value[index] - selectedUnit.Offset) / selectedUnit.Slope, selectedUnit.Min, selectedUnit.Max);
      }
      catch
      {
        Logger.Error("Error calculating values for quantity '" + quantity + "'");
      }
      return calculatedValue;
    }

    /// <summary>
    /// Scalar form of the array overload: it maps a default-unit value to the selected unit and
    /// returns NaN if an exception is caught.
    /// </summary>
    public double DefaultToSelected(string quantity, double value)
    {
      double calculatedValue = Double.NaN;
      try
      {
        QuantityInfo quantityInfo = QuantityInformation(quantity);
        UnitInfo selectedUnit = UnitInformation(quantity, quantityInfo.Selected);
        if (string.Compare(quantityInfo.Default, selectedUnit.Identifier, true) == 0)
          calculatedValue = LimitDouble(value, selectedUnit.Min, selectedUnit.Max);
        else
          calculatedValue = LimitDouble((value - selectedUnit.Offset) / selectedUnit.Slope, selectedUnit.Min, selectedUnit.Max);
      }
      catch
      {
        Logger.Error("Error calculating value for quantity '" + quantity + "'");
      }
      return calculatedValue;
    }

    /// <summary>
    /// Identical to DefaultFromSelected, except that the source unit is named by the caller; the
    /// identity branch clamps to that unit's own range.
    /// </summary>
    public double DefaultFromUnit(string quantity, string unit, double value)
    {
      double calculatedValue = Double.NaN;
      try
      {
        QuantityInfo quantityInfo = QuantityInformation(quantity);
        UnitInfo unitInfo = UnitInformation(quantity, unit);
        if (string.Compare(quantityInfo.Default, unitInfo.Identifier, true) == 0)
          calculatedValue = LimitDouble(value, unitInfo.Min, unitInfo.Max);
        else
        {
          UnitInfo defaultUnit = UnitInformation(quantity, quantityInfo.Default);
          calculatedValue = LimitDouble(value * unitInfo.Slope + unitInfo.Offset, defaultUnit.Min, defaultUnit.Max);
        }
      }
      catch
      {
        Logger.Error("Error calculating value for quantity '" + quantity + "' and unit '" + unit + "'");
      }
      return calculatedValue;
    }

    /// <summary>
    /// Inverse of DefaultFromUnit; the result is clamped to the target unit's range in both
    /// branches.
    /// </summary>
    public double DefaultToUnit(string quantity, string unit, double value)
    {
      double calculatedValue = Double.NaN;
      try
      {
        QuantityInfo quantityInfo = QuantityInformation(quantity);
        UnitInfo unitInfo = UnitInformation(quantity, unit);
        if (string.Compare(quantityInfo.Default, unitInfo.Identifier, true) == 0)
          calculatedValue = LimitDouble(value, unitInfo.Min, unitInfo.Max);
        else
          calculatedValue = LimitDouble((value - unitInfo.Offset) / unitInfo.Slope, unitInfo.Min, unitInfo.Max);
      }
      catch
      {
        Logger.Error("Error calculating value for quantity '" + quantity + "' and unit '" + unit + "'");
      }
      return calculatedValue;
    }

    /// <summary>
    /// NaN fails both comparisons, so it is returned unchanged rather than clamped.
    /// </summary>
    private double LimitDouble(double value, double min, double max)
    {
      double result = value;
      if (value < min)
        result = min;
      else if (value > max)
        result = max;
      return result;
    }

    /// <summary>
    /// Converts in place from the default unit to the selected unit without clamping and returns
    /// the selected unit's engineering-unit text; eu is set to empty only when an exception escapes
    /// the outer block.
    /// </summary>
    public void ToSelected(ref double value, out string eu, string quantity)
    {
      try
      {
        QuantityInfo quantityInfo = QuantityInformation(quantity);
        UnitInfo selectedUnit = UnitInformation(quantity, quantityInfo.Selected);
        eu = selectedUnit.EU;
        try
        {
          if (string.Compare(quantityInfo.Default, selectedUnit.Identifier, true) != 0)
            value = (value - selectedUnit.Offset) / selectedUnit.Slope;
        }
        catch
        {
          Logger.Error("Error calculating value for quantity '" + quantity + "'");
        }
      }
      catch
      {
        eu = string.Empty;
      }
    }

    /// <summary>
    /// No exception handling here: a Selected key missing from Units throws KeyNotFoundException to
    /// the caller.
    /// </summary>
    public void SelectedUnitInfoFromQuantity(string quantity, out UnitInfo unitInfo)
    {
      QuantityInfo quantityInfo = QuantityInformation(quantity);
      unitInfo = quantityInfo.Units[quantityInfo.Selected];
    }

    /// <summary>
    /// Returns the first quantity, in dictionary enumeration order, that has a unit whose EU text
    /// matches, case-insensitively by default, or "Unknown" when none matches.
    /// </summary>
    public string QuantityFromEngineeringUnit(string eu, bool ignorecase = true)
    {
      string quantity = "Unknown";

      try
      {
        foreach (QuantityInfo quantityInfo in quantitiesDictionary.Values)
        {
          foreach (UnitInfo unitInfo in quantityInfo.Units.Values)
          {
            if (0 == String.Compare(eu, unitInfo.EU, ignorecase))
            {
              quantity = quantityInfo.Identifier;
              break;
            }
          }
          // The inner break leaves only the unit loop, so this check stops the outer loop once a
          // match has been recorded.
          if ("Unknown" != quantity)
            break;
        }
      }
      catch
      {
        Logger.Error("Error retrieving quantity from unit '" + eu + "'");
      }

      return quantity;
    }

  }
}
