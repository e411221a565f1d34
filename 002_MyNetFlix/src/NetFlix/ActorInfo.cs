/*
 * Looks up a catalog entry by ActorID through a NetFlixQueue connection, picks up the name, and
 * turns the filmography links into a DataSet from the MyNetFlix web service. Name and ActorID are
 * plain stored strings, so set ActorID before calling GetMovies.
 */
using System.Windows.Forms;
using System.Data;
using System.Xml;
using System.Xml.Serialization;
using MyNetFlix;
using MediaPortal.GUI.Library;
using MediaPortal.Util;
using MediaPortal.Configuration;
using MediaPortal.Dialogs;

  namespace MyNetFlix.NetFlix
  {
    public class ActorInfo
    {
		  #region Constructor

		  public ActorInfo()
		  {
		  }
      #endregion
      
      #region Properties
      
      string _name="";
       public string Name
       { 
          get {return _name;}
          set{_name =value;}
       }
       
       string _actorId="";
       public string ActorID
       {
          get {return _actorId;}
          set{_actorId = value;}
       }
      #endregion
      
      #region Methods
      /// <summary>
      /// Walks the entry's XML nodes in order and reparses each one as its own document. The first
      /// link node with a filmography child ends the walk, and every child's href goes to
      /// GetArrayFormats. Name is only updated from a name node met before that point. With no such
      /// link the result is null.
      /// </summary>
      public DataSet GetMovies()
      {
        NetFlixQueue queue = new NetFlixQueue();
        WrapNetflix.CatalogTitle ctitle = queue.Con.Catalog.GetFullTitle(_actorId);
        
        MyNetFlix.info.mynetflix.MyNetFlix service = new MyNetFlix.info.mynetflix.MyNetFlix();
        foreach (var element in ctitle.Source.Nodes())
        {
           XmlDocument dx = new XmlDocument();
           dx.LoadXml(element.ToString());
           if(dx.DocumentElement.Name=="link")
           {
             XmlNodeList nlist = dx.DocumentElement.SelectNodes("filmography");
             
             foreach(XmlNode node in nlist)
             {
               if(node.Name=="filmography")
               {
                 XmlNodeList seriesnodes = node.ChildNodes;
                 object[] list = new object[seriesnodes.Count];
                 for(int i=0; i < seriesnodes.Count; i++)
                 {
                       list[i] = seriesnodes[i].Attributes["href"].Value;
                 }
                 return service.GetArrayFormats(list);
               }
             }
             
             
           }
           else if(dx.DocumentElement.Name == "name")
           {
              _name = dx.DocumentElement.InnerText;
           }
        }
        return null;
      }
    }
    #endregion
  }
