/*
 * Fixes the payload type of PostRequest to cls_FileStructure and adds no members of its own.
 */
namespace LANTAVIA.Entities;

public class PostFileRequest : PostRequest<cls_FileStructure>
{
}
