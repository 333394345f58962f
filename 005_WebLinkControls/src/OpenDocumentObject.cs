using System;
using Obnevio.RepositoryAccess;
using WebLinkCommon;
namespace WebLinkControls
{
   /// <summary>
   /// This class is used to cache entry information to display in the viewer
   /// </summary>
   internal class OpenDocumentObject
   {
      internal DocumentInfo m_Doc;
      internal DateTime m_Expiration;


      /// <summary>
      /// Stores the document with its expiry time; nothing here enforces the expiry.
      /// </summary>
      internal OpenDocumentObject(DocumentInfo Doc, DateTime Expiration)
      {
         m_Doc = Doc;
         m_Expiration = Expiration;
      }
   }
}
