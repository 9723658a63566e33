/*
 * Writes the updates held by a WSUS server, reached through the
 * Microsoft.UpdateServices.Administration API, to an indented UTF-8 XML file named
 * UpdateDetails.xml in the current directory. Main creates one XmlTextWriter, opens the document
 * and its root element, then fetches the updates and passes each to GetUpdateXML. GetUpdateXML
 * writes one complete Update element into whatever element is open on the shared writer. Main then
 * closes the root and the writer. The root must be open before any GetUpdateXML call, or the
 * Update elements would have no parent element.
 */
using System;
using Microsoft.UpdateServices.Administration;

namespace UpdatesToXML
{
    internal static class UpdatesToXML
    {
        [STAThread]
        public static void Main()
        {
            IUpdateServer server;
            UpdateCollection updates;
            // Starts as null so the catch block can tell whether the writer was created before the
            // failure and needs closing.
            System.Xml.XmlTextWriter xml = null;

            try
            {
                // write feedback
                Console.WriteLine("Getting list of updates");

                // create and setup the XML document
                xml = new System.Xml.XmlTextWriter(Environment.CurrentDirectory + "\\UpdateDetails.xml", System.Text.Encoding.UTF8);
                // Indented formatting with four-space indentation puts each nested element on its
                // own line, indented one level deeper than its parent.
                xml.Formatting = System.Xml.Formatting.Indented;
                xml.Indentation = 4;
                // Passing true writes standalone="yes" into the XML declaration.
                xml.WriteStartDocument(true);
                // The root stays open through the whole loop, and each Update element becomes its
                // child.
                xml.WriteStartElement("Updates");

                // get server object and all updates
                server = AdminProxy.GetUpdateServer();
                // Asks for updates of any approval state across the full DateTime range, with null
                // for the two remaining filter arguments.
                updates = server.GetUpdates(ApprovedStates.Any, DateTime.MinValue, DateTime.MaxValue, null, null);

                // grab some info and write it to XML
                foreach (IUpdate updateItem in updates)
                {
                    // Every update is written into the same open Updates element.
                    GetUpdateXML(xml, updateItem);
                }

                // close XML
                xml.WriteEndElement();
                // Closing flushes the buffered output to UpdateDetails.xml and releases the file;
                // the success message is printed only after that.
                xml.Close();
                Console.WriteLine("Done. Results are written to the UpdateDetails.xml file in the current folder");
            }
            catch (Exception ex)
            {
                Console.WriteLine("An error occured:\r\nError text: " + ex.Message + "\r\nStack trace: " + ex.StackTrace + "\r\n");
                // The writer is null here if the failure happened in its constructor, so Close is
                // called only when it exists.
                if (xml != null)
                {
                    // Closing on failure flushes whatever was written so far, so the file can hold
                    // a partial document without a closed root.
                    xml.Close();
                }
                // The process ends with exit code 0 in this path as well.
                Environment.Exit(0);
            }
        }

        /// <summary>
        /// Writes one Update element, holding attributes and nested child elements, at the writer's
        /// current position. Every element it starts it also ends, so the writer is back at the
        /// same nesting level when the call returns.
        /// </summary>
        public static void GetUpdateXML(System.Xml.XmlTextWriter xml, IUpdate update)
        {
            System.Collections.Specialized.StringCollection knowledgebaseArticles;
            System.Collections.Specialized.StringCollection securityBulletins;
            System.Collections.Specialized.StringCollection additionalInformation;
            UpdateCollection updatesThatIncludeThisUpdate;
            UpdateCollection updatesIncludedByThisUpdate;
            UpdateCollection updatesSupersededByThisUpdate;
            UpdateCollection updatesThatSupersedeThisUpdate;

            // write the status bits
            xml.WriteStartElement("Update");
            // The update's GUID is turned into its text form and upper-cased, so IDs appear as
            // upper-case hexadecimal.
            xml.WriteAttributeString("UpdateID", update.Id.UpdateId.ToString().ToUpper());
            xml.WriteAttributeString("Title", update.Title);
            xml.WriteAttributeString("Classification", update.UpdateClassificationTitle);
            xml.WriteAttributeString("LegacyName", update.LegacyName);
            xml.WriteAttributeString("Description", update.Description);
            // Arrival time is converted to local time and written as the short date and short time
            // joined by a space, both formatted by the current culture.
            xml.WriteAttributeString("SyncDate", update.ArrivalDate.ToLocalTime().ToShortDateString() + " " + update.ArrivalDate.ToLocalTime().ToShortTimeString());
            xml.WriteAttributeString("ReleaseDate", update.CreationDate.ToLocalTime().ToShortDateString() + " " + update.CreationDate.ToLocalTime().ToShortTimeString());
            // The severity value is written through its ToString text.
            xml.WriteAttributeString("MsrcSeverity", update.MsrcSeverity.ToString());

            // write the Security Bulletins
            xml.WriteStartElement("SecurityBulletins");
            securityBulletins = update.SecurityBulletins;
            foreach (string securityBulletin in securityBulletins)
            {
                xml.WriteStartElement("SecurityBulletin");
                xml.WriteAttributeString("Number", securityBulletin);
                xml.WriteEndElement();
            }
            xml.WriteEndElement();

            // write the KB articles
            xml.WriteStartElement("KBArticles");
            knowledgebaseArticles = update.KnowledgebaseArticles;
            foreach (string knowledgebaseArticle in knowledgebaseArticles)
            {
                xml.WriteStartElement("KBArticle");
                xml.WriteAttributeString("ArticleNumber", knowledgebaseArticle);
                xml.WriteEndElement();
            }
            xml.WriteEndElement();

            // write the AdditionalInformationUrls
            xml.WriteStartElement("AdditionalInformationUrls");
            additionalInformation = update.AdditionalInformationUrls;
            foreach (string url in additionalInformation)
            {
                xml.WriteStartElement("AdditionalInformationUrl");
                xml.WriteAttributeString("URL", url);
                xml.WriteEndElement();
            }
            xml.WriteEndElement();

            // write the updates this update includes
            updatesIncludedByThisUpdate = update.GetRelatedUpdates(UpdateRelationship.UpdatesIncludedInUpdate);
            // Both "include" relationships are fetched before either is written, and the results
            // are only used after this point.
            updatesThatIncludeThisUpdate = update.GetRelatedUpdates(UpdateRelationship.UpdatesIncludingUpdate);
            // Relationship sections are left out completely when they have no entries, unlike the
            // three containers above.
            if (updatesIncludedByThisUpdate.Count > 0)
            {
                xml.WriteStartElement("UpdatesIncludedByThisUpdate");
                foreach (IUpdate relatedUpdatesUpdate in updatesIncludedByThisUpdate)
                {
                    xml.WriteStartElement("Update");
                    // Related updates are written in short form with only the ID, title and
                    // classification, and no nested lists.
                    xml.WriteAttributeString("UpdateID", relatedUpdatesUpdate.Id.UpdateId.ToString().ToUpper());
                    xml.WriteAttributeString("Title", relatedUpdatesUpdate.Title);
                    xml.WriteAttributeString("Classification", relatedUpdatesUpdate.UpdateClassificationTitle);
                    xml.WriteEndElement();
                }
                xml.WriteEndElement();
            }

            // write the updates that include this update
            if (updatesThatIncludeThisUpdate.Count > 0)
            {
                xml.WriteStartElement("UpdatesThatIncludThisUpdate");
                foreach (IUpdate relatedUpdatesUpdate in updatesThatIncludeThisUpdate)
                {
                    xml.WriteStartElement("Update");
                    xml.WriteAttributeString("UpdateID", relatedUpdatesUpdate.Id.UpdateId.ToString().ToUpper());
                    xml.WriteAttributeString("Title", relatedUpdatesUpdate.Title);
                    xml.WriteAttributeString("Classification", relatedUpdatesUpdate.UpdateClassificationTitle);
                    xml.WriteEndElement();
                }
                xml.WriteEndElement();
            }

            // write the updates this update supersedes
            updatesSupersededByThisUpdate = update.GetRelatedUpdates(UpdateRelationship.UpdatesSupersededByUpdate);
            // The supersede lists are fetched as a pair in the same way.
            updatesThatSupersedeThisUpdate = update.GetRelatedUpdates(UpdateRelationship.UpdatesSupersedingUpdate);
            // Same pattern as the include sections: the superseded section appears only when this
            // update supersedes at least one other update.
            if (updatesSupersededByThisUpdate.Count > 0)
            {
                xml.WriteStartElement("UpdatesSupersededByThisUpdate");
                foreach (IUpdate relatedUpdatesUpdate in updatesSupersededByThisUpdate)
                {
                    xml.WriteStartElement("Update");
                    xml.WriteAttributeString("UpdateID", relatedUpdatesUpdate.Id.UpdateId.ToString().ToUpper());
                    xml.WriteAttributeString("Title", relatedUpdatesUpdate.Title);
                    xml.WriteAttributeString("Classification", relatedUpdatesUpdate.UpdateClassificationTitle);
                    xml.WriteEndElement();
                }
                xml.WriteEndElement();
            }

            // write the updates that superseded this update
            if (updatesThatSupersedeThisUpdate.Count > 0)
            {
                // Lists the updates that replace this one, written in the same three-attribute
                // form.
                xml.WriteStartElement("UpdatesThatSupersedeThisUpdate");
                foreach (IUpdate relatedUpdatesUpdate in updatesThatSupersedeThisUpdate)
                {
                    xml.WriteStartElement("Update");
                    xml.WriteAttributeString("UpdateID", relatedUpdatesUpdate.Id.UpdateId.ToString().ToUpper());
                    xml.WriteAttributeString("Title", relatedUpdatesUpdate.Title);
                    xml.WriteAttributeString("Classification", relatedUpdatesUpdate.UpdateClassificationTitle);
                    xml.WriteEndElement();
                }
                xml.WriteEndElement();
            }

            // Ends the Update element opened at the top of this method. All nested elements were
            // already closed, so this returns the writer to the root level.
            xml.WriteEndElement();
        }
    }
}
