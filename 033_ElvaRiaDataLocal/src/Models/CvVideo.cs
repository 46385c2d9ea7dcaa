using System;
using System.Collections.Generic;

namespace ElvaRia.Data.Local.Models
{
    /// <summary>
    /// One catalogue entry. Several fields below are numeric flags whose meanings are given in
    /// their own comments; read Protected, Permission and Exportable together, as each limits
    /// playback differently.
    /// </summary>
    public class CvVideo
    {
        /// <summary>
        /// 视频 ID
        /// </summary>
        public long Id { get; set; }

        /// <summary>
        /// 所属类目
        /// </summary>
        public long CategoryId { get; set; }

        /// <summary>
        /// 标题
        /// </summary>
        public string Title { get; set; }

        /// <summary>
        /// 视频像对应的图片文件名（包括后缀名.jpg）
        /// </summary>
        public string CoverImage { get; set; }

        /// <summary>
        /// 时长的标注格式
        /// </summary>
        public string Duration { get; set; }

        /// <summary>
        /// 制作时间
        /// </summary>
        public string ProductionYear { get; set; }

        /// <summary>
        /// 制作人
        /// </summary>
        public string Producer { get; set; }

        /// <summary>
        /// 产品编号
        /// </summary>
        public string ItemCode { get; set; }

        /// <summary>
        /// 分销商
        /// </summary>
        public string Distributor { get; set; }

        /// <summary>
        /// 描述
        /// </summary>
        public string Description { get; set; }

        /// <summary>
        /// 所属年级
        /// </summary>
        public string GradeLevel { get; set; }

        /// <summary>
        /// 存储地点
        /// </summary>
        public double LocationRef { get; set; }

        /// <summary>
        /// 许可证
        /// </summary>
        public string LiceseKey { get; set; }

        /// <summary>
        /// 播放权限 0：10秒用户和正式用户，1：仅正式用户
        /// </summary>
        public int Protected { get; set; }


        /// <summary>
        /// 保护密钥
        /// </summary>
        public string ProtectedKey { get; set; }

        /// <summary>
        /// 版权警示
        /// </summary>
        public int ShowScreenrightNotice { get; set; }

        /// <summary>
        /// 媒体类型
        /// </summary>
        public CvObjectType ObjectType { get; set; }


        /// <summary>
        /// 出版商
        /// </summary>
        public string Publisher { get; set; }

        /// <summary>
        /// 来源
        /// </summary>
        public string Source { get; set; }

        /// <summary>
        /// 观看人群
        /// </summary>
        public int IntendedAudience { get; set; }

        /// <summary>
        /// 播放权限 1：全部用户，0：限制用户
        /// </summary>
        public int Permission { get; set; }

        /// <summary>
        /// 来源网址
        /// </summary>
        public string SourceUrl { get; set; }

        /// <summary>
        /// 权力声明
        /// </summary>
        public string CopyrightNotice { get; set; }

        /// <summary>
        /// 播放权限 0上级库用户除了正式用户，用户用户仅10秒播放，1本库所有用户均为正式用户
        /// </summary>
        public int Exportable { get; set; }

        /// <summary>
        /// 全库ID
        /// </summary>
        public long GlobalId { get; set; }

        /// <summary>
        /// 主页网址
        /// </summary>
        public string HomeUrl { get; set; }

        /// <summary>
        /// 自定义网站链接
        /// </summary>
        public string HomeEmbeddedUrl { get; set; }

        /// <summary>
        /// 网页ID
        /// </summary>
        public long HomeId { get; set; }

        /// <summary>
        /// Home Module Item 状态 0：普通，1：精选，2：推荐
        /// </summary>
        public int HomeStatus { get; set; }

        /// <summary>
        /// 最新发布时间
        /// </summary>
        public DateTime? BroadcastDateTime { get; set; }

        /// <summary>
        /// 系列ID
        /// </summary>
        public long SeriesId { get; set; }
        
        /// <summary>
        /// Chapters
        /// </summary>
        public List<CvChapter> Chapters { get; set; }
    }
}
