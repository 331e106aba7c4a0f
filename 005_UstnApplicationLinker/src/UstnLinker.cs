/*
 * Links elements of a host application to legacy objects in a repository document, talking to the
 * host only through the static Provider. Provider reports the active document and the selected
 * element's parameters, and it activates, closes and highlights objects. References are strings of
 * model name, element id and name separated by '|', and the helpers split, rebuild and compare
 * them so that two references to the same element match whatever their names. Selecting an element
 * creates a legacy object from parameters the user picks; the other operations compare parameter
 * values with the host or copy them across. A document that is not open is opened from the
 * repository and then waited for, either by a blocking poll or by a timer that activates the
 * object once the document appears.
 */
#region Using directives

using DranoTo;
using System;
using System.Threading;
using System.Collections;
using System.Drawing;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Xml.Serialization;
using System.Text;
using System.Linq;

#endregion

namespace UstnApplicationLinker
{
    #region App
    /// <summary>
    /// Contract for the host side: the linker asks it for the current document and selection, looks
    /// up parameters by reference, and sends activate, close and highlight requests keyed by file
    /// path and reference.
    /// </summary>
    public interface IAppCommunication
    {
        AppParameters GetParameters();
        UstnApplicationLinker.DocumentData GetDocument();
        UstnApplicationLinker.Parameters GetParametersByReference(string reference);
        void ActivateLinkObject(LinkObjectID linkID);
        void CloseDocument(string documntPath);
        void HighlightObjects(LinkObjectID[] in_linkIDs);
    }
    #endregion  
    public class UstnLinker : CoreApplicationLinkerBase
    {     
        #region Attributes

        /// <summary>
        /// Gate shared by all instances: 1 while a timer callback is running, 0 otherwise, switched
        /// with Interlocked so overlapping ticks skip instead of running at once.
        /// </summary>
        private static int usingTimerProc = 0;

        /// <summary>
        /// Object waiting to be activated once its document has opened; set by
        /// OpenDocumentFromRepository and cleared by the timer callback.
        /// </summary>
        private KNLegacyObject m_openObj = null;
        /// <summary>
        /// Deadline for that wait, set 120 seconds ahead when the timer starts; later ticks give up
        /// and clear the state.
        /// </summary>
        private DateTime m_openObjTimerTimeStamp = DateTime.Now;
        private System.Threading.Timer m_openObjTimer = null;

        /// <summary>
        /// Every instance goes through this one static host connection; assigning another
        /// IAppCommunication swaps the host for all linkers.
        /// </summary>
        public static IAppCommunication Provider = new PartnerApp();

        #endregion

        #region Properties

        private KNLegacyObjectType m_LegacyObjType = null;
        public KNLegacyObjectType LegacyObjType
        {
            get
            {
                // Looked up lazily by linker name and cached; if the lookup yields null, it is
                // retried on the next access.
                if (m_LegacyObjType == null)
                {
                    ApplicationLinkers coll = sys.GetApplicationLinkers();
                    m_LegacyObjType = coll.GetLegacyTypeForLinker(GetLinkerName());
                }
                return m_LegacyObjType;
            }
        }

        public override bool CanExtractContent
        {
            get
            {
                return false;
            }
        }

        #endregion

        #region Methods

        #region helper

        /// <summary>
        /// Splits on '|': part 0 is the model name, part 1 the element id, and any later parts are
        /// joined without separators into the name. Example: "M1|E7|Door" gives ("M1", "E7",
        /// "Door"), and "M|E|a|b" gives name "ab". A null reference throws.
        /// </summary>
        public static void SplitReferenceIntoParts(string in_reference, out string out_modelName, out string out_elementID, out string out_name)
        {
            string[] arr = in_reference.Split('|');

            out_modelName = "";
            out_elementID = "";
            out_name = "";

            for (int i = 0; i < arr.GetLength(0); ++i)
            {
                switch (i)
                {
                    case 0: out_modelName = arr[i];
                        break;
                    case 1: out_elementID = arr[i];
                        break;
                    default: out_name += arr[i];
                        break;
                }
            }
            // A reference with only one part is read as a bare element id. Example: "E7" first
            // gives model "E7" and element ""; this swap turns it into element "E7" with model "".
            if (string.IsNullOrEmpty(out_elementID))
            {
                out_elementID = out_modelName;
                out_modelName = "";
            }
        }

        /// <summary>
        /// Always writes both separators, even for empty parts. Example: ("", "E7", "Door") gives
        /// "|E7|Door", which splits back into model "", element "E7", name "Door".
        /// </summary>
        public static string CreateReferenceFromParts(string in_modelName, string in_elementID, string in_name)
        {
            StringBuilder sb = new StringBuilder();
            if (!string.IsNullOrEmpty(in_modelName))
            {
                sb.Append(in_modelName);
            }
            sb.Append('|');

            if (!string.IsNullOrEmpty(in_elementID))
            {
                sb.Append(in_elementID);
            }

            sb.Append('|');

            if (!string.IsNullOrEmpty(in_name))
            {
                sb.Append(in_name);
            }

            return sb.ToString();
        }

        /// <summary>
        /// Keeps model and element, replacing only the trailing name. Any separators inside the old
        /// name are lost because Split drops them.
        /// </summary>
        public static string ReplaceNameInTheReference(string in_reference, string in_newName)
        {
            string modelName = null;
            string elementId = null;
            string oldName = null;

            SplitReferenceIntoParts(in_reference, out modelName, out elementId, out oldName);
            return CreateReferenceFromParts(modelName, elementId, in_newName);
        }

        /// <summary>
        /// Names are ignored, so "E7", "|E7|" and "|E7|Other" all refer to the same element.
        /// </summary>
        public static bool IsReferencedTheSameElement(string ref1, string ref2)
        {
            string mN1 = null;
            string eId1 = null;
            string n1 = null;

            SplitReferenceIntoParts(ref1, out mN1, out eId1, out n1);

            string mN2 = null;
            string eId2 = null;
            string n2 = null;

            SplitReferenceIntoParts(ref2, out mN2, out eId2, out n2);

            return mN1 == mN2 && eId1 == eId2;
        }

        #endregion

        public override Color GetBackgroundColor()
        {
            // Fixed RGB color for this linker; the alpha is left at full opacity.
            return Color.FromArgb(86, 199, 255);
        }

        public override string GetClassName()
        {
            return "UstnApplicationLinker.UstnLinker";
        }

        public override string GetLinkerName()
        {
            return "UstnLinker";
        }

        /// <summary>
        /// Detaches every parameter: "In" parameters become free parameters with an empty
        /// direction, and every Reference is cleared. in_object is not used, and the result is
        /// always true.
        /// </summary>
        public override bool BreakLink(KNLegacyObject in_object)
        {
            foreach (KNParameter p in m_parameters)
            {
                if (p.Direction == "In")
                {
                    // Only the direction changes; Value and Unit stay as last read.
                    p.Direction = "";        // list parameter as free parameter
                }
                p.Reference = "";
            }
            return true;
        }

        public override bool BreakLinkForOpenDocument(KNLegacyObject in_object)
        {
            return BreakLink(in_object);
        }

        public override void CloseDocument()
        {
            CloseDocumentImpl(m_document);
        }

        /// <summary>
        /// Provider reports a single current document, so "open" means that document's path equals
        /// this one's, compared case-insensitively through ToLower.
        /// </summary>
        public override bool IsDocumentOpen(KNDocument in_document)
        {
            if (in_document == null)
            {
                throw new NullReferenceException();
            }
            DocumentData docData = Provider.GetDocument();
            return (docData != null && docData.FilePath.ToLower() == in_document.GetLocalPath().ToLower());
        }
        private bool IsDocumentOpen(KNLegacyObject in_object)
        {
            if (in_object == null)
            {
                throw new NullReferenceException();
            }
            return IsDocumentOpen(in_object.Document);
        }

        public override void SetActiveDocument()
        {
            // Cleared first, so when the host has no active document, m_document stays null rather
            // than pointing at the previous document.
            m_document = null;     // to force prompt for document
            DocumentData activeDoc = Provider.GetDocument();
            if (activeDoc == null)
            {
                Util.ShowMessage("NothingSelected", MessageBoxIcon.Warning);
                return;
            }
            SetDocument(Path.GetDirectoryName(activeDoc.FilePath), Path.GetFileName(activeDoc.FilePath));
        }

        public override KNLegacyObject GetSelectedObject(bool in_parseText, ArrayList out_affectedNodes)
        {
            AppParameters appParams = Provider.GetParameters();
            if (appParams == null)
            {
                Util.ShowMessage("NothingSelected", MessageBoxIcon.Warning);
                return null;
            }
            // SetDocument may leave m_document null, which the next check catches.
            SetDocument(Path.GetDirectoryName(appParams.Document.FilePath), Path.GetFileName(appParams.Document.FilePath));

            if (m_document == null || appParams.RefData == null)
            {
                return null;
            }

            KNLegacyObject[] legacyObjects = m_document.GetLegacyObjects();

            // An element that already has a legacy object is not linked again; the nodes linked to
            // it are returned through out_affectedNodes and the method returns null.
            if (AlreadyInKollabNet(appParams, out_affectedNodes, legacyObjects))
            {
                return null;
            }

            m_displayText = appParams.RefData.DisplayText;
            // The rich-text form is the plain display text; no formatting is added.
            m_rtf = m_displayText;

            // Must be computed from the document's current legacy objects before the new one is
            // created, so the number follows the highest one already used.
            m_shortText = GetUniqueName(legacyObjects);

            return CreateLegacyObject(appParams, in_parseText, m_shortText);
        }

        /// <summary>
        /// Determines whether the properties of the link are different from those of the connected MicroStation Graphic resp. Parameters
        /// </summary>
        /// <param name="in_object">UstnLink object which will be examined</param>
        /// <param name="out_removed">If this is true after execution, the object was deleted from
        /// the linked document (in case of some linkers), so the callings program can act accordingly.</param>
        /// <returns>True, if Parameters are changed, false if not</returns>
        public override bool IsObjectChanged(KNLegacyObject in_object, ref bool out_removed)
        {
            bool returnValue = false;
            out_removed = false;

            if (!IsDocumentOpen(in_object))
            {
                // A failed open counts as "not changed". Outside pwc.exe this call also returns
                // false right after starting the activation timer, so this check reports no change
                // then too.
                if (!OpenDocumentFromRepository(in_object, in_object.IsTestMode || in_object.IsReadOnlyMode))
                {
                    return false;
                }
            }

            Parameters appParams = Provider.GetParametersByReference(in_object.Reference);
            if (appParams == null)
            {
                // The host no longer knows this reference, so the element is treated as deleted
                // and counted as a change.
                out_removed = true;
                return true;
            }

            // An empty display text from the host is not taken as a change; only a differing
            // non-empty one is.
            if (!string.IsNullOrEmpty(appParams.DisplayText) && appParams.DisplayText != m_displayText)
            {
                return true;
            }
            if (appParams == null || appParams.Params == null)
            {
                return false;
            }

            KNParameters knParams = appParams.GetKNParameters();
            foreach (KNParameter outParam in m_parameters)
            {
                // Compares only parameters that have a direction and no Reference of their own;
                // any one missing in the host, or differing in Value or Unit, ends the loop with
                // true.
                if (!string.IsNullOrEmpty(outParam.Direction) && string.IsNullOrEmpty(outParam.Reference))
                {
                    KNParameter newParam = knParams.GetByName(outParam.Name);
                    if (newParam == null)
                    {
                        returnValue = true;
                        break;
                    }
                    if (newParam.Value != outParam.Value || newParam.Unit != outParam.Unit)
                    {
                        returnValue = true;
                        break;
                    }
                }
            }
            return returnValue;
        }

        /// <summary>
        /// Copies Value and Unit from the host into "In" parameters whose names match; others are
        /// left alone. Both the early exits and the normal path return false.
        /// </summary>
        public override bool SetSelectedObject(KNLegacyObject in_object, ArrayList out_affectedDocument)
        {
            if (!IsDocumentOpen(in_object))
            {
                return false;
            }

            Parameters appParams = Provider.GetParametersByReference(in_object.Reference);
            if (appParams == null || appParams.Params == null)
            {
                return false;
            }
            KNParameters knParams = appParams.GetKNParameters();
            foreach (KNParameter outParam in m_parameters)
            {
                if (outParam.Direction != "In")
                {
                    continue;
                }
                KNParameter newParam = knParams.GetByName(outParam.Name);
                if (newParam != null)
                {
                    outParam.Value = newParam.Value;
                    outParam.Unit = newParam.Unit;
                }
            }

            return false;
        }

        public override void ShowObject(KNLegacyObject in_object)
        {
            if (!IsDocumentOpen(in_object))
            {
                if (!OpenDocumentFromRepository(in_object, in_object.IsTestMode || in_object.IsReadOnlyMode))
                {
                    return;
                }
            }

            LinkObjectID linkID = new LinkObjectID();
            linkID.FilePath = in_object.Document.GetLocalPath();
            linkID.Reference = in_object.Reference;

            Provider.ActivateLinkObject(linkID);
        }

        /// <summary>
        /// Updates the in_object with the newest values from the app
        /// </summary>
        /// <param name="in_object">to be updated UstnLink</param>
        /// <returns>true, if document is opened and update has been executed</returns>
        public override bool UpdateLatestObjectData(KNLegacyObject in_object)
        {
            // Nothing is opened here; a closed document returns false and leaves the parameters
            // unchanged.
            if (!IsDocumentOpen(in_object))
            {
                return false;
            }

            Parameters appParams = Provider.GetParametersByReference(in_object.Reference);
            if (appParams == null || appParams.Params == null)
            {
                return false;
            }

            KNParameters newKollabParams = new KNParameters();
            KNParameters appKnParams = appParams.GetKNParameters();
            // Builds a new collection instead of editing in place. "In" parameters without a
            // Reference are cloned and refreshed, and they are dropped if the host lacks that
            // name. All other parameters are carried over as the same objects.
            foreach (KNParameter ekP in m_parameters)
            {
                if (ekP.Direction == "In" && string.IsNullOrEmpty(ekP.Reference))
                {
                    KNParameter newKollab = ekP.Clone();
                    KNParameter newparam = appKnParams.GetByName(newKollab.Name);
                    if (newparam != null)
                    {// Only update parameters which already exist, so that the types of the parameters are right
                        newKollab.Value = newparam.Value;
                        newKollab.Unit = newparam.Unit;

                        newKollabParams.Add(newKollab);
                    }
                }
                else
                {
                    newKollabParams.Add(ekP);
                }
            }
            m_parameters = newKollabParams;
            // Takes the host's display text as is, even if empty, unlike IsObjectChanged, which
            // ignores an empty one.
            m_displayText = appParams.DisplayText;
            m_rtf = m_displayText;

            return true;
        }

        public override void CloseObject(KNLegacyObject in_object)
        {
            if (in_object == null)
            {
                return;
            }
            CloseDocumentImpl(in_object.Document);
        }

        public override void HighlightObjects(KNLegacyObject[] in_objects)
        {
            if (in_objects == null)
            {
                return;
            }
            // The array matches in_objects index for index, and each entry carries the document's
            // local path and the object's reference.
            int j = 0;
            LinkObjectID[] linkObjects = new LinkObjectID[in_objects.Length];
            foreach (KNLegacyObject legacyObject in in_objects)
            {
                LinkObjectID lObj = new LinkObjectID();
                lObj.FilePath = legacyObject.Document.GetLocalPath();
                lObj.Reference = legacyObject.Reference;
                linkObjects[j] = lObj;
                ++j;
            }

            Provider.HighlightObjects(linkObjects);
        }

        public override bool WriteAccessRequired()
        {
            return false;
        }
        
        #region Internal methods

        private KNLegacyObject CreateLegacyObject(AppParameters in_appParams, bool in_parseText, string in_name)
        {
            if ((in_appParams.RefData == null) || (in_appParams.RefData.Params == null))
            {
                return null;
            }

            // With no host parameters, the dialog is skipped and the object is created without
            // adding any parameters.
            if (0 < in_appParams.RefData.Params.GetLength(0))
            {
                // ask which parameters are to be included in KollabNet
                using (SelectParameters selectParametersForm = new SelectParameters())
                {
                    selectParametersForm.Parameters = in_appParams.RefData.Params;
                    DialogResult res = selectParametersForm.ShowDialog();
                    if (DialogResult.OK != res)
                    {
                        return null;
                    }

                    // Keeps only the parameters the user chose in the dialog; cancelling ends the
                    // creation with null.
                    in_appParams.RefData.Params = selectParametersForm.Parameters;
                    KNParameters newParams = in_appParams.RefData.GetKNParameters();
                    if (m_parameters == null)
                    {
                        m_parameters = newParams;
                    }
                    else
                    {
                        // Every chosen name is checked against the existing ones before anything
                        // is added, so one clash rejects the whole selection and leaves
                        // m_parameters as it was.
                        foreach (KNParameter newParam in newParams)
                        {
                            foreach (KNParameter param in m_parameters)
                            {
                                if (param.Name == newParam.Name)
                                {
                                    MessageBox.Show(string.Format(Util.LocalizedResourceManager.GetLocalizedString("ParameterNameIsNotUnique"), newParam.Name),
                                                    KNSystem.ProductLongTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                                    return null;
                                }
                            }
                        }

                        foreach (KNParameter newParam in newParams)
                        {
                            m_parameters.Add(newParam);
                        }
                    }
                }
            }

            KNLegacyObject legObj = new KNLegacyObject();
            legObj.Document = m_document;
            // The host's reference keeps its model and element; its name part is replaced by the
            // generated unique name.
            legObj.Reference = ReplaceNameInTheReference(in_appParams.Reference, in_name);
            legObj.LegacyObjectType = LegacyObjType;

            return legObj;

        }

        /// <summary>
        /// Finds the highest number that the document's naming scheme reads from the names of
        /// existing references, then asks the scheme for the next name. Example: names numbered 3
        /// and 5 leave number at 5 before GetNextNumber. Objects whose reference has an empty name
        /// are skipped.
        /// </summary>
        private string GetUniqueName(KNLegacyObject[] legacyObjects)
        {
            DranoTo.RequirementNaming naming = new DranoTo.RequirementNaming();
            naming.Scheme = this.m_document.NamingScheme;
            int number = 0;
            if (legacyObjects == null)
            {
                return naming.GetNextNumber(ref number);
            }

            foreach (KNLegacyObject legacyObject in legacyObjects)
            {
                string modelName = null;
                string elemId = null;
                string name = null;
                SplitReferenceIntoParts(legacyObject.Reference, out modelName, out elemId, out name);
                if (!string.IsNullOrEmpty(name))
                {
                    int objNum = naming.GetNumber(name);
                    if (objNum > number)
                    {
                        number = objNum;
                    }
                }

            }
            return naming.GetNextNumber(ref number);
        }

        /// <summary>
        /// Returns true only when a matching legacy object has linked nodes; a match with no linked
        /// nodes does not count. A given list is cleared first so it holds only this call's nodes,
        /// and a null one is replaced by a local list used just for the count.
        /// </summary>
        private bool AlreadyInKollabNet(AppParameters appParams, ArrayList out_affectedNodes, KNLegacyObject[] legacyObjects)
        {
            if (out_affectedNodes == null)
            {
                out_affectedNodes = new ArrayList();
            }
            else
            {
                out_affectedNodes.Clear();
            }
            if (legacyObjects == null)
            {
                return false;
            }

            foreach (KNLegacyObject legacyObject in legacyObjects)
            {
                if (IsReferencedTheSameElement(appParams.Reference, legacyObject.Reference))
                {
                    base.AddNodes(legacyObject.GetLinkedNodes(), out_affectedNodes);
                }
            }

            return 0 < out_affectedNodes.Count;
        }
        private void CloseDocumentImpl(KNDocument in_document)
        {
            if (in_document == null)
            {
                return;
            }
            // Close is sent only when the host reports this document as its current one.
            if (!IsDocumentOpen(in_document))
            {
                return;
            }
            Provider.CloseDocument(in_document.GetLocalPath());
        }
        /// <summary>
        /// Returns true only when the document is known to be open on return. Outside pwc.exe the
        /// wait is handed to a timer and the result is false, even though ShowObject-style
        /// activation will still happen later.
        /// </summary>
        private bool OpenDocumentFromRepository(KNLegacyObject in_object, bool openReadOnly)
        {
            if (in_object == null || in_object.Document == null)
            {
                throw new NullReferenceException();
            }
            if (!sys.Repository.OpenObject(in_object.Document, openReadOnly))
            {
                return false;
            }
            
            if (!Application.ExecutablePath.EndsWith("pwc.exe", StringComparison.OrdinalIgnoreCase))
            {
                // Only one pending activation exists: a new open drops the previous timer and its
                // object, and any exception from Dispose is ignored.
                if (m_openObjTimer != null)
                {
                    try
                    {
                        m_openObjTimer.Dispose();
                    }
                    catch (Exception)
                    {}
                }
                m_openObjTimerTimeStamp = DateTime.Now.AddSeconds(120);
                m_openObj = in_object;
                // Ticks every 500 ms, the first after 500 ms, on a thread-pool thread, until the
                // callback disposes it.
                m_openObjTimer = new System.Threading.Timer(OnSelectObjectTimer, null, 500, 500);
                return false;
            }

            DateTime timeOut = DateTime.Now.AddSeconds(120);
            // Blocking path: checks about once a second for up to 120 seconds, and DoEvents keeps
            // the UI thread handling messages between checks.
            while (timeOut >= DateTime.Now)
            {
                if (IsDocumentOpen(in_object.Document))
                {
                    return true;
                }
                System.Threading.Thread.Sleep(1000);
                Application.DoEvents();
            }

            return false;
        }

        public void OnSelectObjectTimer(object data)
        {
            // Exchange returns the old value, so only a caller that found 0 enters; exceptions
            // from the tick are swallowed and the gate is reset in finally.
            if (System.Threading.Interlocked.Exchange(ref usingTimerProc, 1) == 0)
            {
                try
                {
                    OnSelectObjectTimer_priv(data);
                }
                catch (Exception)
                {}
                finally
                {
                    System.Threading.Interlocked.Exchange(ref usingTimerProc, 0);
                }
            }
        }
        private void OnSelectObjectTimer_priv(object data)
        {
            if (m_openObj == null || m_openObjTimer == null)
            {
                return;
            }

            // Ends the wait after the deadline or when the object has no document, clearing both
            // fields so later ticks return at once.
            if (DateTime.Now > m_openObjTimerTimeStamp || m_openObj.Document == null)
            {
                m_openObjTimer.Dispose();
                m_openObjTimer = null;
                m_openObj = null;
                return;
            }

            if (IsDocumentOpen(m_openObj.Document))
            {
                LinkObjectID linkID = new LinkObjectID();
                linkID.FilePath = m_openObj.Document.GetLocalPath();
                linkID.Reference = m_openObj.Reference;

                // The timer and the pending object are cleared before the activation, so no later
                // tick can activate the same object a second time.
                m_openObjTimer.Dispose();
                m_openObjTimer = null;
                m_openObj = null;
                Provider.ActivateLinkObject(linkID);
            }
        }
        #endregion

        #endregion
    }
}
