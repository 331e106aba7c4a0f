using BRIRIBEX.Model.Enum;
using SupplyChain.Authentication;
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq.Expressions;
using System.Net.Http;
using System.Net.Http.Headers;
using WSGSharp;

namespace BTSTypes
{
    public class OutgoingPackage : Package
    {
        /// <summary>
        /// Ссылка на проект, к которому относится данный исходящий пакет.
        /// </summary>
        [RelatedClass("Proj_OPs", "Proj", Direction.FromTargetClass, false)]
        public Project Project { get; set; }

        /// <summary>
        /// Дата создания пакета.
        /// </summary>
        public DateTime CreatedDate { get; set; }

        /// <summary>
        /// Дата изменения пакета.
        /// </summary>
        public DateTime LastModifiedDate { get; set; }

        /// <summary>
        /// Участие, от имени которого пакет был последний раз изменен.
        /// </summary>
        [RelatedClass("ProjPart_OPs_LastModifiedBy", "ProjParticipant", Direction.FromTargetClass, false)]
        public ProjectParticipant LastModifiedBy { get; set; }

        /// <summary>
        /// Участие, создавшее пакет.
        /// </summary>
        [RelatedClass("ProjPart_OPs_CreatedBy", "ProjParticipant", Direction.FromTargetClass, false)]
        public ProjectParticipant CreatedBy { get; set; }

        /// <summary>
        /// Дата отправки пакета на внутреннее согласование.
        /// </summary>
        public DateTime? SentForReviewDate { get; set; }

        /// <summary>
        /// Участие, от имени которого пакет был отправлен на внутреннее согласование.
        /// </summary>
        [RelatedClass("ProjPart_OPs_Sent4RevBy", "ProjParticipant", Direction.FromTargetClass, false)]
        public ProjectParticipant SentForReviewBy { get; set; }

        /// <summary>
        /// Участие проекта, которому пакет отослан на внутреннее согласование.
        /// </summary>
        [RelatedClass("ProjPart_OPs_Sent4RevTo", "ProjParticipant", Direction.FromTargetClass, false)]
        public ProjectParticipant SentForReviewTo { get; set; }

        /// <summary>
        /// Дата выпуска пакета.
        /// </summary>
        public DateTime? IssuedDate { get; set; }

        /// <summary>
        /// Участие, выпустившее данный пакет.
        /// </summary>
        [RelatedClass("ProjPart_OPs_IssBy", "ProjParticipant", Direction.FromTargetClass, false)]
        public ProjectParticipant IssuedBy { get; set; }

        /// <summary>
        /// Дата аннулирования данного исходящего пакета. Если null - не аннулирован.
        /// </summary>
        public DateTime? RecalledDate { get; set; }

        /// <summary>
        /// Причина аннулирования данного исходящего пакета.
        /// </summary>
        public string RecallReason { get; set; }

        /// <summary>
        /// Участие, аннулировавшее данный пакет.
        /// </summary>
        [RelatedClass("ProjPart_OPs_RecBy", "ProjParticipant", Direction.FromTargetClass, false)]
        public ProjectParticipant RecalledBy { get; set; }

        /// <summary>
        /// Срок выпуска исходящего пакета.
        /// </summary>
        public DateTime? IssueDueDate { get; set; }

        /// <summary>
        /// За какое количество дней до достижения IssueDueDate начинать уведомлять ответственных за выпуск OP лиц.
        /// </summary>
        public int? IssueDueReminderDaysCount { get; set; }

        /// <summary>
        /// Дата, до которой получатели пакета должны подтвердить ознакомление с ним.
        /// </summary>
        public DateTime? AcknowledgeDueDate { get; set; }

        /// <summary>
        /// Количество календарных дней, через которое, после даты выпуска OP, наступит дата AcknowledgeDueDate.
        /// </summary>
        public int? AcknowledgeDueDaysAfterIssue { get; set; }

        /// <summary>
        /// Тип способа назначения даты AcknowledgeDueDate.
        /// </summary>
        public ActiveDueDateType? AcknowledgeDueActiveType { get; set; }

        /// <summary>
        /// За какое количество дней до достижения AcknowledgeDueDate начинать уведомлять получателей OP.
        /// </summary>
        public int? AcknowledgeDueReminderDaysCount { get; set; }

        /// <summary>
        /// Дата, до которой получатели пакета должны отправить ответ.
        /// </summary>
        public DateTime? ResponseDueDate { get; set; }

        /// <summary>
        /// Количество календарных дней, через которое, после даты выпуска OP, наступит дата ResponseDueDate.
        /// </summary>
        public int? ResponseDueDaysAfterIssue { get; set; }

        /// <summary>
        /// Тип способа назначения даты ResponseDueDate.
        /// </summary>
        public ActiveDueDateType? ResponseDueActiveType { get; set; }

        /// <summary>
        /// За какое количество дней до достижения ResponseDueDate начинать уведомлять получателей OP.
        /// </summary>
        public int? ResponseDueReminderDaysCount { get; set; }

        /// <summary>
        /// Версия исходящего пакета.
        /// </summary>
        public int? PackageVersion { get; set; }

        /// <summary>
        /// Идентификатор связанного пакета.
        /// </summary>
        public Guid? RelatedPackageId { get; set; }

        /// <summary>
        /// Ссылки на предопределенные варианты ответов, которые могут быть даны получателями
        /// в отношении выпущенного в рассылку исходящего пакета.
        /// </summary>
        [RelatedClass("OP_OPResps", "OPResp", Direction.ToTargetClass)]
        public OutgoingPackagePossibleItemResponse[] PossibleResponses { get; set; }

        /// <summary>
        /// Ссылка на файл, связываемый с исходящим пакетом, содержащий документы.
        /// </summary>
        [RelatedClass("File_OP", "File", Direction.FromTargetClass, false)]
        public OutgoingPackageFile DocumentsFile { get; set; }

        /// <summary>
        /// Ссылка на файл, связываемый с исходящим пакетом, содержащий ответы.
        /// </summary>
        [RelatedClass("File_OP_Resp", "File", Direction.FromTargetClass, false)]
        public File ResponsesFile { get; set; }

        /// <summary>
        /// Ссылка на файл, связываемый с исходящим пакетом, включающий сопроводительное письмо.
        /// </summary>
        [RelatedClass("File_OP_CovLet", "File", Direction.FromTargetClass, false)]
        public OutgoingPackageCoverLetterFile CoverLetterFile { get; set; }

        /// <summary>
        /// Ссылка на шаблон сопроводительного письма, использованный для его создания.
        /// </summary>
        [RelatedClass("OP_CovLetTmpl", "ProjCovLetTmpl", Direction.FromTargetClass, false)]
        public OutgoingPackageCoverLetterTemplate CoverLetterTemplate { get; set; }

        /// <summary>
        /// Атрибуты пакета.
        /// </summary>
        [RelatedClass("OP_Attrs", "Attr", Direction.ToTargetClass)]
        public OutgoingPackageAttribute[] Attributes { get; set; }

        /// <summary>
        /// Индивидуальные получатели (кому непосредственно направлен пакет).
        /// </summary>
        [RelatedClass("OP_OPRecps", "OPRecip", Direction.ToTargetClass)]
        public OutgoingPackageRecipient[] PackageRecipients { get; set; }

        /// <summary>
        /// Ссылка на шаблоны атрибутов элемента.
        /// </summary>
        [RelatedClass("OP_PckgItemAttrTmpl", "PckgItemAttrTmpl", Direction.ToTargetClass)]
        public OutgoingPackageItemAttributeTemplate[] PackageItemAttributeTemplates { get; set; }

        /// <summary>
        /// Папки, включающие в себя Items.
        /// </summary>
        [RelatedClass("OP_OPFlds", "OPFld", Direction.ToTargetClass)]
        public OutgoingPackageFolder[] Folders { get; set; }

        /// <summary>
        /// Входящие в пакет элементы.
        /// </summary>
        [RelatedClass("OP_OPItems", "OPItem", Direction.ToTargetClass)]
        public OutgoingPackageItem[] Items { get; set; }

        /// <summary>
        /// Строковый идентификатор цели формирования пакета.
        /// </summary>
        public string PurposeName { get; set; }

        /// <summary>
        /// Признак того, что от каждого получателя этого исходящего пакета требуется подтверждение ознакомления с ним.
        /// </summary>
        public bool IsAcknowledgeRequired { get; set; }

        /// <summary>
        /// Признак того, что от получателей этого исходящего пакета требуется ответ в отношении включенных в пакет элементов.
        /// </summary>
        public bool IsResponseRequired { get; set; }

        /// <summary>
        /// Ссылка на шаблон цели пакета.
        /// </summary>
        [RelatedClass("PckgPrpTmpl_OP", "PckgPurpTmpl", Direction.FromTargetClass, false)]
        public ProjectPurpose PurposeTemplate { get; set; }

        /// <summary>
        /// Ссылка на набор шаблонов атрибутов элементов.
        /// </summary>
        [RelatedClass("PckgItemAttrTmplsSet_OPs", "PckgItemAttrTmplsSet", Direction.FromTargetClass, false)]
        public PackageItemAttributeTemplatesSet PackageItemAttributeTemplatesSet { get; set; }

        /// <summary>
        /// Статус выпуска пакета.
        /// </summary>
        public IssueStatus IssueStatus { get; set; }

        /// <summary>
        /// Тип связи пакета с другими пакетами.
        /// </summary>
        public PackageRelationType? RelationType { get; set; }

        /// <summary>
        /// Состояние согласования пакета внутри организации.
        /// </summary>
        public ReviewState ReviewState { get; set; }

        /// <summary>
        /// Комментарий пользователя к пакету при отправке его на внутреннее согласование.
        /// </summary>
        public string SentForReviewComment { get; set; }

        /// <summary>
        /// Комментарий к пакету при внутреннем согласовании.
        /// </summary>
        public string ReviewComment { get; set; }

        /// <summary>
        /// Признак того, что запись перемещена в архив.
        /// </summary>
        public bool IsArchived { get; set; }

        /// <summary>
        /// Сводная статистика по получателям этого исходящего пакета.
        /// </summary>
        [RelatedClass("OP_OPRecipStats", "OPRecipStats", Direction.ToTargetClass)]
        public OutgoingPackageRecipientsStats Stats { get; set; }

        /// <summary>
        /// Признак того, что пакет является конфиденциальным.
        /// </summary>
        public bool IsConfidential { get; set; }

        /// <summary>
        /// Ссылка на строку матрицы, связанную с данным пакетом.
        /// </summary>
        [RelatedClass("OP_DxMRow", "DxMRow", Direction.FromTargetClass, false)]
        public DxMatrixRow DxMatrixRow { get; set; }

        /// <summary>
        /// Ссылка на входящий пакет, из которого был переслан данный исходящий пакет.
        /// </summary>
        [RelatedClass("IP_OP", "IP", Direction.FromTargetClass, false)]
        public IncomingPackage ForwardedFromPackage { get; set; }

        /// <summary>
        /// Информация о настройке консолидации ответов.
        /// </summary>
        public ICollection<ForwardedResponsesConsolidationInfo> ForwardedResponsesConsolidationInfos { get; set; }

    }

    /// <summary>
    /// Класс, представляющий параметры для консолидации ответов.
    /// </summary>
    public class ForwardedResponsesConsolidationInfo
    {
        /// <summary>
        /// Идентификатор участия.
        /// </summary>
        public Guid ProjectParticipantId { get; set; }

        /// <summary>
        /// Признак автоматической консолидации.
        /// </summary>
        public bool IsAutoConsolidateEnabled { get; set; }

        /// <summary>
        /// Список ответов, которые были перемещены / скопированы при консолидации.
        /// </summary>
        public ICollection<CopiedResponse> CopiedResponses { get; set; } = new List<CopiedResponse>();
    }

    /// <summary>
    /// Перемещенный / скопированный ответ.
    /// </summary>
    public class CopiedResponse
    {
        /// <summary>
        /// Идентификатор ответа.
        /// </summary>
        public Guid Id { get; set; }

        /// <summary>
        /// Дата копирования / перемещения.
        /// </summary>
        public DateTime CopiedDate { get; set; }
    }

    /// <summary>
    /// Сводная статистика по получателям исходящего пакета.
    /// </summary>
    public class OutgoingPackageRecipientsStats
    {
        /// <summary>
        /// Ссылка на пакет, по получателям которого отображаются данные сводки. В отношении этого свойства следует использовать режим RelatedClass, равный FromTargetClass.
        /// </summary>
        [RelatedClass("OP_OPRecipStats", "OP", Direction.FromTargetClass, false)]
        public OutgoingPackage Package { get; set; }

        /// <summary>
        /// Количество получателей, подтвердивших получение пакета.
        /// </summary>
        public int Acknowledged { get; set; }

        /// <summary>
        /// Количество получателей, которым предстоит подтвердить получение пакета.
        /// </summary>
        public int ToAcknowledge { get; set; }

        /// <summary>
        /// Количество получателей, отправивших ответ.
        /// </summary>
        public int Responded { get; set; }

        /// <summary>
        /// Количество получателей, которым предстоит отправить ответ.
        /// </summary>
        public int ToRespond { get; set; }
    }

    /// <summary>
    /// Атрибут исходящего пакета.
    /// </summary>
    public class OutgoingPackageAttribute : Attribute
    {
        /// <summary>
        /// Ссылка на пакет, к которому относится данный атрибут. В отношении этого свойства следует использовать режим RelatedClass, равный FromTargetClass.
        /// </summary>
        [RelatedClass("OP_Attrs", "OP", Direction.FromTargetClass, false)]
        public OutgoingPackage Package { get; set; }
    }

    /// <summary>
    /// Атрибуты элемента, которые можно задать шаблоном <see cref="OutgoingPackageItemAttributeTemplate"/>.
    /// </summary>
    public class OutgoingPackageTemplatableProperty : Attribute
    {
        /// <summary>
        /// Ссылка на шаблон атрибутов элемента.
        /// </summary>
        [RelatedClass("PckgItemAttrTmpl_PckgItemAttrs", "PckgItemAttrTmpl", Direction.FromTargetClass, false)]
        public OutgoingPackageItemAttributeTemplate Template { get; set; }
    }

    /// <summary>
    /// Шаблон атрибутов, которые могут быть выставлены элементам исходящего пакета.
    /// </summary>
    public class OutgoingPackageItemAttributeTemplate : BtsEntity
    {
        /// <summary>
        /// Наименование шаблона атрибута.
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// Тип данных.
        /// </summary>
        public AttributeDataType DataType { get; set; }

        /// <summary>
        /// Ссылка на исходящий пакет.
        /// </summary>
        [RelatedClass("OP_PckgItemAttrTmpl", "OP", Direction.FromTargetClass, false)]
        public OutgoingPackage OutgoingPackage { get; set; }

        /// <summary>
        /// Порядковый номер атрибута.
        /// </summary>
        public int SequenceNumber { get; set; }

        /// <summary>
        /// Признак того, что значение данного атрибута обязательно.
        /// </summary>
        public bool IsValueRequired { get; set; }

        /// <summary>
        /// Признак того, что данный атрибут может содержать несколько значений.
        /// </summary>
        public bool IsMultiValue { get; set; }

        /// <summary>
        /// Тип системного атрибута файловой системы.
        /// </summary>
        public FileSystemAttributeType FileSystemAttributeType { get; set; }

        /// <summary>
        /// Предопределенные значения данного шаблона атрибута.
        /// </summary>
        public ICollection<PredefinedValue> PredefinedValues { get; set; }

        /// <summary>
        /// Список атрибутов экземпляров этого шаблона элемента. В отношении этого свойства следует использовать режим RelatedClass, равный ToTargetClass.
        /// </summary>
        [RelatedClass("PckgItemAttrTmpl_Attrs", "Attr", Direction.ToTargetClass)]
        public OutgoingPackageItemAttributeTemplateAttribute[] Attributes { get; set; }

        public OutgoingPackageItemAttributeTemplate()
        {
            PredefinedValues = new List<PredefinedValue>();
        }
    }

    public class OutgoingPackageItemAttributeTemplateClass : 
        OwnedClass<OutgoingPackageItemAttributeTemplate>, 
        IOutgoingPackageItemAttributeTemplateClass
    {
        public OutgoingPackageItemAttributeTemplateClass(Client client, string className)
            : base(client, className)
        {
        }

        public OutgoingPackageItemAttributeTemplate Create(string repositoryId, string name, AttributeDataType dataType, Guid outgoingPackageId, string authenticationToken = null)
        {
            return
                this.Create(
                    repositoryId,
                    new OutgoingPackageItemAttributeTemplate
                    {
                        Name = name,
                        DataType = dataType,
                        OutgoingPackage = new OutgoingPackage() { Id = outgoingPackageId }
                    },
                    x => new { x.Name, x.DataType, OutgoingPackageId = x.OutgoingPackage.Id },
                    authenticationToken
                );
        }

        public ICreateRequestMessage<OutgoingPackageItemAttributeTemplate> CreateRequest(string repositoryId, string name, AttributeDataType dataType, Guid outgoingPackageId)
        {
            return 
                m_client.CreateRequest(
                    new OutgoingPackageItemAttributeTemplate
                    {
                        Name = name,
                        DataType = dataType,
                        OutgoingPackage = new OutgoingPackage() { Id = outgoingPackageId }
                    },
                    x => new { x.Name, x.DataType, OutgoingPackageId = x.OutgoingPackage.Id },
                    repositoryId, true);
        }

        public override void Delete(string repositoryId, Guid id, string authenticationToken = null)
        {
            m_client.Delete(
                id.ToString(),
                new OutgoingPackageItemAttributeTemplate
                {
                    OutgoingPackage = new OutgoingPackage() { Id = Guid.Empty }
                },
                x => x.OutgoingPackage.Id,
                repositoryId, authenticationToken, true
            );
        }

        public override IDeleteRequestMessage<OutgoingPackageItemAttributeTemplate> DeleteRequest(string repositoryId, Guid id)
        {
            return 
                m_client.DeleteRequest(
                    id.ToString(),
                    new OutgoingPackageItemAttributeTemplate
                    {
                        OutgoingPackage = new OutgoingPackage { Id = Guid.Empty }
                    },
                    x => x.OutgoingPackage.Id,
                    repositoryId, true
                );
        }

        protected override void AddOwnerUpdateExpression(Guid id, IExpressionBuilder<OutgoingPackageItemAttributeTemplate> exprBuilder)
        {
            exprBuilder.Add(
                new OutgoingPackageItemAttributeTemplate
                {
                    OutgoingPackage = new OutgoingPackage()
                    {
                        Id = Guid.Empty
                    }
                },
                x => x.OutgoingPackage
            );
        }
    }


    public class OutgoingPackageItemAttributeTemplateAttribute : Attribute
    {
        /// <summary>
        /// Ссылка на шаблон, задающий атрибуты этого элемента.
        /// </summary>
        [RelatedClass("PckgItemAttrTmpl_Attrs", "PckgItemAttrTmpl", Direction.FromTargetClass, false)]
        public OutgoingPackageItemAttributeTemplate PackageItemAttributeTemplate { get; set; }
    }


    public class OutgoingPackageItemAttributeTemplateAttributeClass : 
        OwnedClass<OutgoingPackageItemAttributeTemplateAttribute>, 
        IOutgoingPackageItemAttributeTemplateAttributeClass
    {
        public OutgoingPackageItemAttributeTemplateAttributeClass(Client client, string className)
            : base(client, className)
        {
        }

        public OutgoingPackageItemAttributeTemplateAttribute Create(
            string repositoryId, 
            string name, 
            AttributeDataType dataType, 
            string value, 
            Guid templateId, 
            Guid setId, 
            Guid projectId, 
            string authenticationToken = null)
        {
            return
                this.Create(
                    repositoryId,
                    new OutgoingPackageItemAttributeTemplateAttribute
                    {
                        PackageItemAttributeTemplate = new OutgoingPackageItemAttributeTemplate() 
                        { 
                            Id = templateId,
                            OutgoingPackage = new OutgoingPackage() { Id = setId }
                        },
                        Name = name,
                        DataType = dataType,
                        Value = value
                    },
                    x => new {
                        x.Name,
                        x.DataType,
                        x.Value,
                        TemplateId = x.PackageItemAttributeTemplate.Id,
                        PackageId = x.PackageItemAttributeTemplate.OutgoingPackage.Id
                    },
                    authenticationToken
                );
        }

        public ICreateRequestMessage<OutgoingPackageItemAttributeTemplateAttribute> CreateRequest(
            string repositoryId,
            string name,
            AttributeDataType dataType,
            string value,
            Guid templateId,
            Guid outgoingPackageId)
        {
            return
                m_client.CreateRequest(
                    new OutgoingPackageItemAttributeTemplateAttribute
                    {
                        PackageItemAttributeTemplate = new OutgoingPackageItemAttributeTemplate()
                        {
                            Id = templateId,
                            OutgoingPackage = new OutgoingPackage() { Id = outgoingPackageId }
                        },
                        Name = name,
                        DataType = dataType,
                        Value = value
                    },
                    x => new
                    {
                        x.Name,
                        x.DataType,
                        x.Value,
                        TemplateId = x.PackageItemAttributeTemplate.Id,
                        PackageId = x.PackageItemAttributeTemplate.OutgoingPackage.Id
                    },
                    repositoryId, true);
        }

        public OutgoingPackageItemAttributeTemplateAttribute Create<T>(
            string repositoryId, 
            string name, 
            T value, 
            Guid templateId, 
            Guid outgoingPackageId, 
            string authenticationToken = null)
        {
            var itemAttribute = new OutgoingPackageItemAttributeTemplateAttribute
            {
                PackageItemAttributeTemplate = new OutgoingPackageItemAttributeTemplate()
                {
                    Id = templateId,
                    OutgoingPackage = new OutgoingPackage() { Id = outgoingPackageId }
                },
                Name = name
            };
            itemAttribute.SetValue(value);
            return
                 this.Create(
                    repositoryId,
                    itemAttribute,
                    x => new
                    {
                        x.Name,
                        x.DataType,
                        x.Value,
                        TemplateId = x.PackageItemAttributeTemplate.Id,
                        PackageId = x.PackageItemAttributeTemplate.OutgoingPackage.Id
                    },
                    authenticationToken
                );
        }

        public override void Delete(string repositoryId, Guid id, string authenticationToken = null)
        {
            m_client.Delete(
                id.ToString(),
                new OutgoingPackageItemAttributeTemplateAttribute
                {
                    PackageItemAttributeTemplate = new OutgoingPackageItemAttributeTemplate()
                    {
                        Id = Guid.Empty,
                        OutgoingPackage = new OutgoingPackage() { Id = Guid.Empty }
                    }
                },
                x => new
                {
                    TemplateId = x.PackageItemAttributeTemplate.Id,
                    PackageId = x.PackageItemAttributeTemplate.OutgoingPackage.Id
                },
                repositoryId, authenticationToken, true
            );
        }

        public override IDeleteRequestMessage<OutgoingPackageItemAttributeTemplateAttribute> DeleteRequest(string repositoryId, Guid id)
        {
            return
                m_client.DeleteRequest(
                    id.ToString(),
                    new OutgoingPackageItemAttributeTemplateAttribute
                    {
                        PackageItemAttributeTemplate = new OutgoingPackageItemAttributeTemplate()
                        {
                            Id = Guid.Empty,
                            OutgoingPackage = new OutgoingPackage() { Id = Guid.Empty }
                        }
                    },
                    x => new
                    {
                        TemplateId = x.PackageItemAttributeTemplate.Id,
                        PackageId = x.PackageItemAttributeTemplate.OutgoingPackage.Id
                    },
                    repositoryId, true
                );
        }

        protected override void AddOwnerUpdateExpression(Guid id, IExpressionBuilder<OutgoingPackageItemAttributeTemplateAttribute> exprBuilder)
        {
            exprBuilder.Add(
                new OutgoingPackageItemAttributeTemplateAttribute
                {
                    PackageItemAttributeTemplate = new OutgoingPackageItemAttributeTemplate()
                    {
                        Id = Guid.Empty,
                        OutgoingPackage = new OutgoingPackage() { Id = Guid.Empty }
                    }
                },
                x => new
                {
                    TemplateId = x.PackageItemAttributeTemplate.Id,
                    PackageId = x.PackageItemAttributeTemplate.OutgoingPackage.Id
                }
            );
        }
    }


    public class OutgoingPackageAttributeClass : OwnedClass<OutgoingPackageAttribute>, IOutgoingPackageAttributeClass
    {
        public OutgoingPackageAttributeClass(Client client, string className)
            : base(client, className)
        {
        }

        public OutgoingPackageAttribute Create(string repositoryId, string name, AttributeDataType dataType, string value, Guid outgoingPackageId, string authenticationToken = null)
        {
            return
                this.Create(
                    repositoryId,
                    new OutgoingPackageAttribute
                    {
                        Package = new OutgoingPackage() { Id = outgoingPackageId },
                        Name = name,
                        DataType = dataType,
                        Value = value
                    },
                    x => new { x.Package, x.Name, x.DataType, x.Value },
                    authenticationToken
                );
        }

        public OutgoingPackageAttribute Create<T>(string repositoryId, string name, T value, Guid outgoingPackageId, string authenticationToken = null)
        {
            var packageAttribute = new OutgoingPackageAttribute
            {
                Package = new OutgoingPackage() { Id = outgoingPackageId },
                Name = name
            };
            packageAttribute.SetValue(value);
            return
                this.Create(
                    repositoryId,
                    packageAttribute,
                    x => new { x.Package, x.Name, x.DataType, x.Value },
                    authenticationToken
                );
        }

        public override void Delete(string repositoryId, Guid id, string authenticationToken = null)
        {
            m_client.Delete(
                id.ToString(),
                new OutgoingPackageAttribute
                {
                    Package = new OutgoingPackage() { Id = Guid.Empty }
                },
                x => x.Package.Id,
                repositoryId, authenticationToken, true
            );
        }

        public override IDeleteRequestMessage<OutgoingPackageAttribute> DeleteRequest(string repositoryId, Guid id)
        {
            return m_client.DeleteRequest(
                id.ToString(),
                new OutgoingPackageAttribute
                {
                    Package = new OutgoingPackage { Id = Guid.Empty }
                }, x => x.Package.Id, repositoryId, true);
        }

        protected override void AddOwnerUpdateExpression(Guid id, IExpressionBuilder<OutgoingPackageAttribute> exprBuilder)
        {
            var attr = new OutgoingPackageAttribute()
            {
                Package = new OutgoingPackage()
                {
                    Id = Guid.Empty
                }
            };
            exprBuilder.Add(
                attr,
                x => x.Package
            );
        }
    }
}
