namespace LM_X_DLL
{
	using System;
	using System.Data;
	using System.Collections.Generic;
	using System.IO;
	using System.Text;

	public class ClsLM_X
	{
		/// <summary>
		/// Gets the essential data from a plain-text file and loads it into a DataSet
		/// </summary>
		public DataSet GetData(string FilePath)
		{
			try
			{
				FeatureCollection objFeatureCollection = new FeatureCollection();
				UserCollection objUserCollection = new UserCollection();
				List<FeatureCollection> objFeatureCollectionList = new List<FeatureCollection>();
				DataSet ds = new DataSet();
				DataTable dtOuput1 = null;
				DataTable dtOuput2 = null;
				string hostName = string.Empty;
				if (!FilePath.Trim().Equals(string.Empty))
				{

					// The report is rewritten to a corrected temp file first, because the raw
					// report may not parse as XML.
					FilePath = XMLFileErrorCorection(FilePath);
					System.Xml.XmlDocument objXmlDocument = new System.Xml.XmlDocument();
					// With no resolver, external DTDs and entities are not fetched while loading.
					objXmlDocument.XmlResolver = null;
					System.Xml.XmlNodeList objXmlNodeList;
					dtOuput1 = GetDataTableForOutPut1();
					dtOuput2 = GetDataTableForOutPut2();
					objXmlDocument.Load(FilePath);
					var Licence = objXmlDocument.SelectSingleNode("LM-X//LICENSE_PATH");
					if (Licence != null)
					{
						// Only the first LICENSE_PATH is read. Its HOST fills the Server column of
						// every row in both tables, and a missing HOST attribute throws.
						hostName = Licence.Attributes["HOST"].Value;
					}
					objXmlNodeList = objXmlDocument.SelectNodes("LM-X//LICENSE_PATH//FEATURE");
					foreach (System.Xml.XmlNode objXmlNode in objXmlNodeList)
					{
						objFeatureCollection = new FeatureCollection();
						if (objXmlNode.Attributes != null)
						{
							if (objXmlNode.Attributes["NAME"] != null)
							{
								objFeatureCollection.FeatureName = objXmlNode.Attributes["NAME"].Value;
							}
							if (objXmlNode.Attributes["USED_LICENSES"] != null)
							{
								objFeatureCollection.UsedLic = objXmlNode.Attributes["USED_LICENSES"].Value;
							}
							if (objXmlNode.Attributes["TOTAL_LICENSES"] != null)
							{
								objFeatureCollection.TotalLic = objXmlNode.Attributes["TOTAL_LICENSES"].Value;
							}
							System.Xml.XmlNodeList objxml = objXmlNode.ChildNodes;
							// Users may sit inside a USED wrapper or directly under FEATURE. Only
							// the first child is checked for that wrapper.
							if (objxml != null && objxml.Count > 0 && objxml.Item(0).Name == "USED")
							{
								objxml = objxml.Item(0).ChildNodes;
							}
							if (objxml != null && objxml.Count > 0)
							{
								// UserInfo stays null when a feature has no children, and that
								// null is what skips the user rows below.
								objFeatureCollection.UserInfo = new List<UserCollection>();
								foreach (System.Xml.XmlNode objXMlN in objxml)
								{
									objUserCollection = new UserCollection();
									if (objXMlN.Attributes != null)
									{
										if (objXMlN.Attributes["NAME"] != null)
										{
											objUserCollection.UserName = objXMlN.Attributes["NAME"].Value;
										}
										if (objXMlN.Attributes["HOST"] != null)
										{
											objUserCollection.UserHost = objXMlN.Attributes["HOST"].Value;
										}
										if (objXMlN.Attributes["IP"] != null)
										{
											objUserCollection.UserIP = objXMlN.Attributes["IP"].Value;
										}
										if (objXMlN.Attributes["USED_LICENSES"] != null)
										{
											objUserCollection.UsedLic = objXMlN.Attributes["USED_LICENSES"].Value;
										}
										if (objXMlN.Attributes["LOGIN_TIME"] != null)
										{
											objUserCollection.LoginTime = objXMlN.Attributes["LOGIN_TIME"].Value;
										}
										if (objXMlN.Attributes["CHECKOUT_TIME"] != null)
										{
											objUserCollection.CheckOutTime = objXMlN.Attributes["CHECKOUT_TIME"].Value;
										}
										if (objXMlN.Attributes["BORROW_EXPIRE_TIME"] != null)
										{
											objUserCollection.BorrowExpireTime = objXMlN.Attributes["BORROW_EXPIRE_TIME"].Value;
										}
										objFeatureCollection.UserInfo.Add(objUserCollection);
									}
								}
							}
							objFeatureCollectionList.Add(objFeatureCollection);
						}
					}
				}
				// When FilePath is blank, the list is empty and both tables are null, so an empty
				// DataSet is returned.
				if (objFeatureCollectionList != null)
				{
					foreach (FeatureCollection item in objFeatureCollectionList)
					{
						DataRow dr1 = dtOuput1.NewRow();
						// The column order must match GetDataTableForOutPut1, because values are
						// set by index.
						dr1[0] = hostName;
						dr1[1] = item.FeatureName;
						dr1[2] = item.UsedLic;
						dr1[3] = item.TotalLic;
						dtOuput1.Rows.Add(dr1);
						if (item.UserInfo != null)
						{
							foreach (UserCollection user in item.UserInfo)
							{
								DataRow dr2 = dtOuput2.NewRow();
								// The column order must match GetDataTableForOutPut2, because
								// values are set by index.
								dr2[0] = hostName;
								dr2[1] = item.FeatureName;
								dr2[2] = user.UserName;
								dr2[3] = user.UserHost;
								dr2[4] = user.UserIP;
								dr2[5] = user.UsedLic;
								dr2[6] = user.LoginTime;
								dr2[7] = user.CheckOutTime;
								dr2[8] = user.BorrowExpireTime;
								dtOuput2.Rows.Add(dr2);
							}

						}
					}
				}
				// The tables are added in this order, so callers find features at Tables[0] and
				// users at Tables[1].
				if (dtOuput1 != null)
				{
					ds.Tables.Add(dtOuput1);
				}
				if (dtOuput2 != null)
				{
					ds.Tables.Add(dtOuput2);
				}
				return ds;
			}
			catch (System.ArgumentOutOfRangeException ex)
			{
				// "throw ex" resets the stack trace to this method.
				throw ex;
			}
			catch (System.IO.IOException ex)
			{
				throw ex;
			}
			catch (Exception ex)
			{
				throw ex;
			}
		}

		/// <summary>
		/// create and declare datatable for the first output.
		/// </summary>
		private DataTable GetDataTableForOutPut1()
		{
			// All columns are strings, so license counts and times keep the report's own text.
			DataTable dtOutPut1 = new DataTable();
			DataColumn ServerName, FeatureName, UsedLic, TotalLic;
			ServerName = new DataColumn("Server");
			ServerName.DataType = System.Type.GetType("System.String");
			dtOutPut1.Columns.Add(ServerName);

			FeatureName = new DataColumn("Feature");
			FeatureName.DataType = System.Type.GetType("System.String");
			dtOutPut1.Columns.Add(FeatureName);

			UsedLic = new DataColumn("USED_LICENSES");
			UsedLic.DataType = System.Type.GetType("System.String");
			dtOutPut1.Columns.Add(UsedLic);

			TotalLic = new DataColumn("TOTAL_LICENSES");
			TotalLic.DataType = System.Type.GetType("System.String");
			dtOutPut1.Columns.Add(TotalLic);
			return dtOutPut1;
		}

		/// <summary>
		/// decalaring the second table for 2nd outpu
		/// </summary>
		private DataTable GetDataTableForOutPut2()
		{
			DataTable dtOutPut2 = new DataTable();
			DataColumn ServerName, FeatureName, UserName, UserHost;
			ServerName = new DataColumn("Server");
			ServerName.DataType = System.Type.GetType("System.String");
			dtOutPut2.Columns.Add(ServerName);

			FeatureName = new DataColumn("Feature");
			FeatureName.DataType = System.Type.GetType("System.String");
			dtOutPut2.Columns.Add(FeatureName);

			UserName = new DataColumn("User Name");
			UserName.DataType = System.Type.GetType("System.String");
			dtOutPut2.Columns.Add(UserName);

			UserHost = new DataColumn("User Host");
			UserHost.DataType = System.Type.GetType("System.String");
			dtOutPut2.Columns.Add(UserHost);

			DataColumn col = new DataColumn("User IP");
			col.DataType = System.Type.GetType("System.String");
			dtOutPut2.Columns.Add(col);

			col = new DataColumn("Used Licenses");
			col.DataType = System.Type.GetType("System.String");
			dtOutPut2.Columns.Add(col);


			col = new DataColumn("Login Time");
			col.DataType = System.Type.GetType("System.String");
			dtOutPut2.Columns.Add(col);

			col = new DataColumn("Checkout Time");
			col.DataType = System.Type.GetType("System.String");
			dtOutPut2.Columns.Add(col);

			col = new DataColumn("Borrow Expire Time");
			col.DataType = System.Type.GetType("System.String");
			dtOutPut2.Columns.Add(col);
			return dtOutPut2;
		}

		/// <summary>
		/// This funtion will correct XML file. And conver non-XMl file into XML file, so the it can read by the GUI
		/// </summary>
		/// <param name="FilePath">filepath of the RCI file.</param>
		/// <returns>It will return Corrected filepath.</returns>
		private string XMLFileErrorCorection(string FilePath)
		{
			try
			{
				// The working copy sits in the current directory, not next to the source file. Two
				// inputs with the same file name share one temp path, and the second overwrites
				// the first.
				string TempPath = Environment.CurrentDirectory + @"\" + "Temp_" + Path.GetFileName(FilePath);
				if (File.Exists(TempPath))
				{
					File.Delete(TempPath);
				}
				// Work is done on a copy so that the input file is never altered.
				File.Copy(FilePath, TempPath, true);
				File.SetAttributes(TempPath, FileAttributes.Hidden);
				string[] Lines;
				StringBuilder stXmlFile = new StringBuilder();
				Lines = File.ReadAllLines(TempPath);
				//Only lines holding markup are kept, without their indentation, so that plain-text output can be read as XML.
				foreach (var line in Lines)
				{
					if (line.Contains("<") && line.Contains(">"))
					{
						stXmlFile.Append(line.Trim() + "\n");
					}
				}
				// Markup lines are re-split on '\n', so the trailing separator leaves one empty
				// last entry; it matches no branch below and is dropped.
				Lines = stXmlFile.ToString().Split('\n');
				stXmlFile = new StringBuilder();
				int i = 0;
				foreach (var Line in Lines)
				{
					// Lines that are already complete (declarations, self-closing tags, end tags,
					// and the bare USED and FEATURE wrappers) are copied unchanged. Only other
					// opening tags need the closing-tag search below.
					if (Line.StartsWith("<?") && Line.EndsWith("?>") || Line.StartsWith("<") && Line.EndsWith("/>") || Line.StartsWith("</") && Line.EndsWith(">") || Line.ToUpper().Equals("<USED>") || Line.ToUpper().Equals("</USED>") || Line.ToUpper().Equals("</FEATURE>") || Line.ToUpper().Equals("<FEATURE>"))
					{
						stXmlFile.Append(Line + "\r\n");
					}
					else if (Line.StartsWith("<") && Line.EndsWith(">"))
					{
						string strTag = string.Empty;
						bool bFound = false;
						if (Line.IndexOf(' ') > 0)
						{
							// The tag name runs from after '<' to the first space. For example,
							// "<USER NAME=\"a\">" gives "USER". A tag without attributes, such as
							// "<LICENSE_PATH>", gives "LICENSE_PATH" by dropping the first and
							// last characters.
							strTag = Line.Substring(1, Line.IndexOf(' ') - 1);
						}
						else
						{
							strTag = Line.Substring(1, Line.Length - 2);
						}
						strTag = "</" + strTag + ">";
						// The search starts after the current line and requires an exact match
						// with "</TAG>". Trailing text on the closing line will not match, so the
						// opening tag will be self-closed.
						for (int j = i+1; j < Lines.Length; j++)
						{
							if (Lines[j].Equals(strTag))
							{
								bFound = true;
								break;
							}
						}
						if (!bFound)
						{
							// An opening tag with no closing tag later on is turned into a
							// self-closing one. For example, "<USER NAME=\"a\">" becomes "<USER
							// NAME=\"a\"/>". Every '>' in the line is replaced, including any
							// inside attribute values.
							strTag = Line.Replace(">", "/>");
							stXmlFile.Append(strTag + "\r\n");
						}
						else
						{
							stXmlFile.Append(Line + "\r\n");
						}
					}
					// The index i keeps the forward search aligned with the position of the
					// current line in Lines.
					i = i + 1;
				}
				// The temp file is hidden, and that attribute can block a later overwrite, so it
				// is deleted before the corrected text is written.
				File.Delete(TempPath);
				File.WriteAllText(TempPath, stXmlFile.ToString());
				File.SetAttributes(TempPath, FileAttributes.Hidden);
				// The corrected temp file is left on disk and its path is returned for loading. It
				// is never removed here.
				return TempPath;
			}
			catch (Exception ex)
			{
				throw ex;
			}
		}

		/// <summary>
		/// A class to hold poco object. It hold the output of the RCI file. And for 
		/// each feature, its features and usage information
		/// </summary>
		public class FeatureCollection
		{
			/// <summary>
			/// Gets or sets feature name.
			/// </summary>
			public string FeatureName { get; set; }

			/// <summary>
			/// Gets or sets used License number.
			/// </summary>
			public string UsedLic { get; set; }

			/// <summary>
			/// Gets or sets total number of license.
			/// </summary>
			public string TotalLic { get; set; }

			/// <summary>
			/// Gets or sets List of Users(class) using this feature.
			/// </summary>
			public List<UserCollection> UserInfo { get; set; }
		}

		/// <summary>
		/// A class to hold detail information regarding the users.These object will be populated in 
		/// FeatureCollection poco.  
		/// </summary>
		public class UserCollection
		{
			/// <summary>
			/// Gets or sets user name.
			/// </summary>
			public string UserName { get; set; }

			/// <summary>
			/// Gets or sets user host where lic is checked out.
			/// </summary>
			public string UserHost { get; set; }

			/// <summary>
			/// Gets or sets user IP.
			/// </summary>
			public string UserIP { get; set; }

			/// <summary>
			/// Gets or sets used lic number.
			/// </summary>
			public string UsedLic { get; set; }

			/// <summary>
			/// Gets or sets login time for the above user.
			/// </summary>
			public string LoginTime { get; set; }

			/// <summary>
			/// Gets or sets checkout time for the license.
			/// </summary>
			public string CheckOutTime { get; set; }

			/// <summary>
			/// Gets or sets Borrow expire time for license.
			/// </summary>
			public string BorrowExpireTime { get; set; }
		}
	}
}
